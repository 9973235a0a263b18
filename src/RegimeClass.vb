''' <summary>
''' One regime (side). Lists use a counter that is the last valid index, -1 when empty; the arrays
''' keep at least one slot. RegimeRel has one entry per regime (0 = war, 1 = peace) and grows or
''' shrinks through AddRegime/Removeregime. The History and AIVP maps are sized MapWidth x Mapheight.
''' The statistics arrays (SLoss, SKills, SProd, ExtraStat, SASKilled, SASProdLost) start with one
''' slot; HandyFunctions.RedimStats sizes them to the SF types, item types and rounds.
''' HQSpriteNr, NationalIconSprite, TempCounter and TempCounterHigh are not saved; LoadSprites and
''' DoTempCounter rebuild them.
''' </summary>
<Serializable()> Public Class RegimeClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public Red As Integer 'main colour: hexes and counter background
    Public Green As Integer
    Public Blue As Integer
    Public Red2 As Integer 'second colour: unit symbols and strength numbers
    Public Green2 As Integer
    Public Blue2 As Integer
    Public People As Integer
    Public BaseMorale As Integer 'percent
    Public ProdBonus As Integer 'percent
    Public ResPts As Integer
    Public AI As Boolean
    Public AIConservative As Single
    Public Sleep As Boolean
    Public DipBlock As Boolean
    Public PassWord As String
    Public ExtraGraphicUse As Integer '-1 = none, else the SFType ExtraCode to draw

    Public UnitName As String
    Public UnitNumber As Integer
    Public HQName As String
    Public HQNumber As Integer

    Public HQSpriteFileName As String
    Public HQSpriteNr As Integer '-1 = none loaded
    Public HQSpriteOverrule As Boolean 'True = draw the HQ sprite in its own colours, not tinted
    Public NationalIconFileName As String
    Public NationalIconSprite As Integer
    Public TempCounter As Bitmap 'counter background in the regime colour, made by DoTempCounter
    Public TempCounterHigh As Bitmap 'the same, highlighted

    Public RegimeRel() As Integer 'per regime: 0 = war, 1 = peace
    Public RegimeSlot(499) As Integer

    Public ResFieldCounter As Integer
    Public ResField() As Boolean 'per research field: researched

    Public ActionCardCounter As Integer
    Public ActionCard(0) As Integer 'card numbers in hand
    Public ActionCardHistoryCounter As Integer
    Public ActionCardHistory(0) As Integer 'card numbers played/recorded

    Public MessCounter As Integer
    Public MessString(0) As String
    Public MessFrontPic(0) As Integer
    Public MessBackPic(0) As Integer

    Public MapWidth As Integer
    Public Mapheight As Integer
    Public HistoryOwner(,) As Integer
    Public HistoryForce(,) As Integer
    Public HistorySFType(,) As Integer
    Public AIVP(,) As Integer
    Public HistoryStepCounter As Integer
    Public HistoryStep(0) As HistoryStepClass

    Public SLoss(0, 0) As Integer '(sftype, round)
    Public SKills(0, 0) As Integer '(sftype, round)
    Public SProd(0, 0) As Integer '(itemtype, round)
    Public ExtraStat(2, 0) As Integer '(0-2, round)
    Public SASKilled(0) As Integer '(sftype)
    Public SASProdLost(0) As Integer '(itemtype)
    Public SASSupplyKilled As Integer
    Public SASSupplyLost As Integer

    Public LoadTransferUnit As Boolean
    Public LoadAreaSlot As Integer
    Public LoadPerHex As Integer
    Public LoadResearchTransfer As Boolean

    ''' <summary>
    ''' nr is the new regime's number, which is also the last regime number, so RegimeRel gets nr + 1
    ''' entries (all war). rescounter is the last research number (ResField gets one entry per field)
    ''' and mapw/maph the last map column/row. hardcoded 0 sets the defaults: name, colours from a
    ''' palette by nr, people 0, morale 100 and the default HQ and icon sprites.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal nr As Integer, ByVal rescounter As Integer, ByVal mapw As Integer, ByVal maph As Integer)
        Dim x, y As Integer
        ReDim RegimeRel(nr)
        ResFieldCounter = rescounter
        ReDim ResField(Math.Max(rescounter, 0))
        MapWidth = mapw
        Mapheight = maph
        ReDim HistoryOwner(mapw, maph)
        ReDim HistoryForce(mapw, maph)
        ReDim HistorySFType(mapw, maph)
        ReDim AIVP(mapw, maph)
        ActionCardCounter = -1
        ActionCardHistoryCounter = -1
        MessCounter = -1
        HistoryStepCounter = -1
        HQSpriteNr = -1
        NationalIconSprite = -1
        If hardcoded = 0 Then
            Name = "Regime " & Trim(Str(nr))
            SetPaletteColours(nr)
            People = 0
            BaseMorale = 100
            ProdBonus = 0
            AI = False
            AIConservative = 0.5
            PassWord = ""
            ExtraGraphicUse = -1
            UnitName = "Division"
            HQName = "HQ"
            HQSpriteFileName = "default/regime/hq.png"
            HQSpriteOverrule = False
            NationalIconFileName = "default/regime/nationalicon.png"
            LoadPerHex = 1
            ' Nothing is known of any hex yet: no owner, no force, no dominant SF type.
            For x = 0 To mapw
                For y = 0 To maph
                    HistoryOwner(x, y) = -1
                    HistoryForce(x, y) = -1
                    HistorySFType(x, y) = -1
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Main colour from an 8-colour palette by regime number; the second colour is the main colour
    ''' three quarters of the way to white, so symbols and numbers stand out on the counter.
    ''' </summary>
    Private Sub SetPaletteColours(ByVal nr As Integer)
        Dim pal(,) As Integer = {{190, 40, 40}, {40, 80, 190}, {40, 150, 50}, {210, 190, 40}, _
                                 {140, 60, 170}, {220, 120, 30}, {40, 170, 170}, {120, 90, 60}}
        Dim p As Integer = Math.Abs(nr) Mod 8
        Red = pal(p, 0)
        Green = pal(p, 1)
        Blue = pal(p, 2)
        Red2 = Red + (255 - Red) * 3 \ 4
        Green2 = Green + (255 - Green) * 3 \ 4
        Blue2 = Blue + (255 - Blue) * 3 \ 4
    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("Red2", Red2)
        info.AddValue("Green2", Green2)
        info.AddValue("Blue2", Blue2)
        info.AddValue("People", People)
        info.AddValue("BaseMorale", BaseMorale)
        info.AddValue("ProdBonus", ProdBonus)
        info.AddValue("ResPts", ResPts)
        info.AddValue("AI", AI)
        info.AddValue("AIConservative", AIConservative)
        info.AddValue("Sleep", Sleep)
        info.AddValue("DipBlock", DipBlock)
        info.AddValue("PassWord", PassWord)
        info.AddValue("ExtraGraphicUse", ExtraGraphicUse)
        info.AddValue("UnitName", UnitName)
        info.AddValue("UnitNumber", UnitNumber)
        info.AddValue("HQName", HQName)
        info.AddValue("HQNumber", HQNumber)
        info.AddValue("HQSpriteFileName", HQSpriteFileName)
        info.AddValue("HQSpriteOverrule", HQSpriteOverrule)
        info.AddValue("NationalIconFileName", NationalIconFileName)
        info.AddValue("RegimeRel", RegimeRel)
        info.AddValue("RegimeSlot", RegimeSlot)
        info.AddValue("ResFieldCounter", ResFieldCounter)
        info.AddValue("ResField", ResField)
        info.AddValue("ActionCardCounter", ActionCardCounter)
        info.AddValue("ActionCard", ActionCard)
        info.AddValue("ActionCardHistoryCounter", ActionCardHistoryCounter)
        info.AddValue("ActionCardHistory", ActionCardHistory)
        info.AddValue("MessCounter", MessCounter)
        info.AddValue("MessString", MessString)
        info.AddValue("MessFrontPic", MessFrontPic)
        info.AddValue("MessBackPic", MessBackPic)
        info.AddValue("MapWidth", MapWidth)
        info.AddValue("Mapheight", Mapheight)
        info.AddValue("HistoryOwner", HistoryOwner)
        info.AddValue("HistoryForce", HistoryForce)
        info.AddValue("HistorySFType", HistorySFType)
        info.AddValue("AIVP", AIVP)
        info.AddValue("HistoryStepCounter", HistoryStepCounter)
        info.AddValue("HistoryStep", HistoryStep)
        info.AddValue("SLoss", SLoss)
        info.AddValue("SKills", SKills)
        info.AddValue("SProd", SProd)
        info.AddValue("ExtraStat", ExtraStat)
        info.AddValue("SASKilled", SASKilled)
        info.AddValue("SASProdLost", SASProdLost)
        info.AddValue("SASSupplyKilled", SASSupplyKilled)
        info.AddValue("SASSupplyLost", SASSupplyLost)
        info.AddValue("LoadTransferUnit", LoadTransferUnit)
        info.AddValue("LoadAreaSlot", LoadAreaSlot)
        info.AddValue("LoadPerHex", LoadPerHex)
        info.AddValue("LoadResearchTransfer", LoadResearchTransfer)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        Red2 = info.GetInt32("Red2")
        Green2 = info.GetInt32("Green2")
        Blue2 = info.GetInt32("Blue2")
        People = info.GetInt32("People")
        BaseMorale = info.GetInt32("BaseMorale")
        ProdBonus = info.GetInt32("ProdBonus")
        ResPts = info.GetInt32("ResPts")
        AI = info.GetBoolean("AI")
        AIConservative = info.GetSingle("AIConservative")
        Sleep = info.GetBoolean("Sleep")
        DipBlock = info.GetBoolean("DipBlock")
        PassWord = info.GetString("PassWord")
        ExtraGraphicUse = info.GetInt32("ExtraGraphicUse")
        UnitName = info.GetString("UnitName")
        UnitNumber = info.GetInt32("UnitNumber")
        HQName = info.GetString("HQName")
        HQNumber = info.GetInt32("HQNumber")
        HQSpriteFileName = info.GetString("HQSpriteFileName")
        HQSpriteOverrule = info.GetBoolean("HQSpriteOverrule")
        NationalIconFileName = info.GetString("NationalIconFileName")
        RegimeRel = CType(info.GetValue("RegimeRel", GetType(Integer())), Integer())
        RegimeSlot = CType(info.GetValue("RegimeSlot", GetType(Integer())), Integer())
        ReDim Preserve RegimeSlot(499)
        ResFieldCounter = info.GetInt32("ResFieldCounter")
        ResField = CType(info.GetValue("ResField", GetType(Boolean())), Boolean())
        ActionCardCounter = info.GetInt32("ActionCardCounter")
        ActionCard = CType(info.GetValue("ActionCard", GetType(Integer())), Integer())
        ActionCardHistoryCounter = info.GetInt32("ActionCardHistoryCounter")
        ActionCardHistory = CType(info.GetValue("ActionCardHistory", GetType(Integer())), Integer())
        MessCounter = info.GetInt32("MessCounter")
        MessString = CType(info.GetValue("MessString", GetType(String())), String())
        MessFrontPic = CType(info.GetValue("MessFrontPic", GetType(Integer())), Integer())
        MessBackPic = CType(info.GetValue("MessBackPic", GetType(Integer())), Integer())
        MapWidth = info.GetInt32("MapWidth")
        Mapheight = info.GetInt32("Mapheight")
        HistoryOwner = CType(info.GetValue("HistoryOwner", GetType(Integer(,))), Integer(,))
        HistoryForce = CType(info.GetValue("HistoryForce", GetType(Integer(,))), Integer(,))
        HistorySFType = CType(info.GetValue("HistorySFType", GetType(Integer(,))), Integer(,))
        AIVP = CType(info.GetValue("AIVP", GetType(Integer(,))), Integer(,))
        HistoryStepCounter = info.GetInt32("HistoryStepCounter")
        HistoryStep = CType(info.GetValue("HistoryStep", GetType(HistoryStepClass())), HistoryStepClass())
        SLoss = CType(info.GetValue("SLoss", GetType(Integer(,))), Integer(,))
        SKills = CType(info.GetValue("SKills", GetType(Integer(,))), Integer(,))
        SProd = CType(info.GetValue("SProd", GetType(Integer(,))), Integer(,))
        ExtraStat = CType(info.GetValue("ExtraStat", GetType(Integer(,))), Integer(,))
        SASKilled = CType(info.GetValue("SASKilled", GetType(Integer())), Integer())
        SASProdLost = CType(info.GetValue("SASProdLost", GetType(Integer())), Integer())
        SASSupplyKilled = info.GetInt32("SASSupplyKilled")
        SASSupplyLost = info.GetInt32("SASSupplyLost")
        LoadTransferUnit = info.GetBoolean("LoadTransferUnit")
        LoadAreaSlot = info.GetInt32("LoadAreaSlot")
        LoadPerHex = info.GetInt32("LoadPerHex")
        LoadResearchTransfer = info.GetBoolean("LoadResearchTransfer")
        HQSpriteNr = -1
        NationalIconSprite = -1
    End Sub

    ''' <summary>
    ''' Loads the HQ symbol and the national icon through BitmapStore (an empty file name gives -1)
    ''' and drops the counter bitmaps, so DoTempCounter rebuilds them from the current graphics.
    ''' HQSpriteOverrule only decides whether the HQ sprite is tinted when drawn.
    ''' </summary>
    Public Sub LoadSprites()
        If Len(HQSpriteFileName) > 0 Then
            HQSpriteNr = BitmapStore.AddFile(HQSpriteFileName, False)
        Else
            HQSpriteNr = -1
        End If
        If Len(NationalIconFileName) > 0 Then
            NationalIconSprite = BitmapStore.AddFile(NationalIconFileName, False)
        Else
            NationalIconSprite = -1
        End If
        ClearTempCounter()
    End Sub

    Public Sub Kill()
        If HQSpriteNr > -1 Then BitmapStore.RemoveBitmapNr(HQSpriteNr)
        If NationalIconSprite > -1 Then BitmapStore.RemoveBitmapNr(NationalIconSprite)
        HQSpriteNr = -1
        NationalIconSprite = -1
        ClearTempCounter()
    End Sub

    Private Sub ClearTempCounter()
        If Not IsNothing(TempCounter) Then TempCounter.Dispose()
        If Not IsNothing(TempCounterHigh) Then TempCounterHigh.Dispose()
        TempCounter = Nothing
        TempCounterHigh = Nothing
    End Sub

    ''' <summary>
    ''' Builds the 38x38 counter backgrounds: the game's DEFAULTCOUNTER tinted with Red/Green/Blue
    ''' (each channel /256, less 1, as the people-colour counters are drawn) and a highlighted one
    ''' with 0.2 added per channel, capped at 1.
    ''' </summary>
    Public Sub DoTempCounter()
        ClearTempCounter()
        TempCounter = MakeCounter(0)
        TempCounterHigh = MakeCounter(0.2)
    End Sub

    Private Function MakeCounter(ByVal extra As Single) As Bitmap
        Dim bmp As New Bitmap(38, 38, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim r As Single = Math.Min(1.0F, extra + Red / 256.0F)
        Dim gr As Single = Math.Min(1.0F, extra + Green / 256.0F)
        Dim b As Single = Math.Min(1.0F, extra + Blue / 256.0F)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.Clear(Color.Transparent)
        DrawMod.Draw(g, BitmapStore.GetBitmap(DrawMod.TGame.DEFAULTCOUNTER), 0, 0, r - 1, gr - 1, b - 1, 1)
        g.Dispose()
        Return bmp
    End Function

    ''' <summary>
    ''' Called on the existing regimes when a new last regime is added: one more RegimeRel entry,
    ''' at war (0).
    ''' </summary>
    Public Sub AddRegime()
        Dim n As Integer = UBound(RegimeRel) + 1
        ReDim Preserve RegimeRel(n)
        RegimeRel(n) = 0
    End Sub

    ''' <summary>
    ''' Drops regime nr's RegimeRel entry; higher entries move down one place, as the regimes do.
    ''' HistoryOwner values naming nr become -1 and higher regime numbers drop by one.
    ''' </summary>
    Public Sub Removeregime(ByVal nr As Integer)
        Dim i, x, y As Integer
        Dim last As Integer = UBound(RegimeRel)
        If nr >= 0 And nr <= last Then
            For i = nr To last - 1
                RegimeRel(i) = RegimeRel(i + 1)
            Next
            ReDim Preserve RegimeRel(last - 1)
        End If
        For x = 0 To UBound(HistoryOwner, 1)
            For y = 0 To UBound(HistoryOwner, 2)
                If HistoryOwner(x, y) = nr Then
                    HistoryOwner(x, y) = -1
                ElseIf HistoryOwner(x, y) > nr Then
                    HistoryOwner(x, y) = HistoryOwner(x, y) - 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' A new research field was appended: one more ResField entry, not yet researched.
    ''' </summary>
    Public Sub AddResField()
        ResFieldCounter = ResFieldCounter + 1
        ReDim Preserve ResField(ResFieldCounter)
        ResField(ResFieldCounter) = False
    End Sub

    ''' <summary>
    ''' Research field nr was removed: its entry goes and later fields move down one place.
    ''' </summary>
    Public Sub RemoveResField(ByVal nr As Integer)
        Dim i As Integer
        If nr < 0 Or nr > ResFieldCounter Then Exit Sub
        For i = nr To ResFieldCounter - 1
            ResField(i) = ResField(i + 1)
        Next
        ResFieldCounter = ResFieldCounter - 1
        If ResFieldCounter > -1 Then ReDim Preserve ResField(ResFieldCounter)
    End Sub

    ''' <summary>
    ''' Puts card number cardnr in the hand (duplicates allowed).
    ''' </summary>
    Public Sub AddActionCard(ByVal cardnr As Integer)
        ActionCardCounter = ActionCardCounter + 1
        ReDim Preserve ActionCard(ActionCardCounter)
        ActionCard(ActionCardCounter) = cardnr
    End Sub

    ''' <summary>
    ''' Removes the card at hand index nr (not a card number); later cards move down. An index
    ''' outside 0..ActionCardCounter changes nothing. The array keeps its size.
    ''' </summary>
    Public Sub RemoveActionCard(ByVal nr As Integer)
        Dim i As Integer
        If nr < 0 Or nr > ActionCardCounter Then Exit Sub
        For i = nr To ActionCardCounter - 1
            ActionCard(i) = ActionCard(i + 1)
        Next
        ActionCardCounter = ActionCardCounter - 1
    End Sub

    ''' <summary>
    ''' Records card number cardnr in the card history. The round is not kept; nothing reads it.
    ''' </summary>
    Public Sub AddActionCardHistory(ByVal cardnr As Integer, ByVal round As Integer)
        ActionCardHistoryCounter = ActionCardHistoryCounter + 1
        ReDim Preserve ActionCardHistory(ActionCardHistoryCounter)
        ActionCardHistory(ActionCardHistoryCounter) = cardnr
    End Sub

    ''' <summary>
    ''' Removes history entry nr (an index); later entries move down.
    ''' </summary>
    Public Sub RemoveActionCardHistory(ByVal nr As Integer)
        Dim i As Integer
        If nr < 0 Or nr > ActionCardHistoryCounter Then Exit Sub
        For i = nr To ActionCardHistoryCounter - 1
            ActionCardHistory(i) = ActionCardHistory(i + 1)
        Next
        ActionCardHistoryCounter = ActionCardHistoryCounter - 1
    End Sub

End Class
