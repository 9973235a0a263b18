''' <summary>
''' Describes one terrain type of a hex map: its sprite and picture file names, the bitmap ids those
''' files get from BitmapStore, movement costs, defence bonuses and flags such as sea, road building
''' and paradrop. File names and rules are persisted through the custom ISerializable code. Every
''' bitmap id and TempHexBitmap is left out, so after deserializing or cloning the ids are zero or
''' Nothing until LoadSprites requests them again. The basic sprite arrays are kept parallel, all
''' sized BasicSpriteCounter + 1, and the override list is sized OverridesCount + 1; a count of -1
''' means empty. The Add, Replace, Load and Kill methods keep BitmapStore in step with the file
''' names held here.
''' </summary>
<Serializable()> Public Class LandscapeTypeClass
    Implements System.Runtime.Serialization.ISerializable
    Public Name As String

    ''' <summary>
    ''' Highest valid index, not the number of sprites: 0 means one sprite. Every Basic* array and
    ''' PlotLast are sized to it, loops run from 0 to it, and LoadSprites and Kill treat -1 as no
    ''' sprites.
    ''' </summary>
    Public BasicSpriteCounter As Integer
    Public BasicSpriteFileName(0) As String
    Public BasicSpriteID(0) As Integer 'loaded bitmap id, is not saved or loaded, is set to the current bitmaps id
    Public BasicSpriteFileName2(0) As String
    Public BasicSpriteID2(0) As Integer 'loaded bitmap id, is not saved or loaded, is set to the current bitmaps id
    ''' <summary>
    ''' Per-sprite value; the hardcoded constructors and the deserialization fallback store -1,
    ''' while AddBasicSprite leaves a new entry at 0.
    ''' </summary>
    Public BasicSpriteRandom(0) As Integer

    Public BasicPicFileName(0) As String
    Public BasicPicID(0) As Integer 'loaded bitmap id, is not saved or loaded, is set to the current bitmaps id
    ''' <summary>
    ''' Saved and loaded, unlike the ID arrays; a sprite added by AddBasicSprite starts False.
    ''' </summary>
    Public PlotLast(0) As Boolean

    Public SpecialLayer As Boolean
    ''' <summary>
    ''' Slots 1 to 64 are used. Every loop over the layer sprites starts at 1, so slot 0 is never
    ''' loaded or released. These ids are not serialized.
    ''' </summary>
    Public LayerSpriteID(64) As Integer 'loaded bitmap id
    Public LayerSpriteFileName(64) As String

    ''' <summary>
    ''' Highest valid index of OverridesType; at -1 the list is empty and CheckOverride returns
    ''' False without touching the array.
    ''' </summary>
    Public OverridesCount As Integer
    Public OverridesType(0) As Integer
    Public OverridesZ As Integer

    ''' <summary>
    ''' 100 slots. The hardcoded constructors fill only 0 to 19, and deserialization pads or trims a
    ''' stored array to exactly this length.
    ''' </summary>
    Public MoveCost(99) As Integer '0-Foot, 1-Armor, 2-Air, 3-Ship
    Public BuildGround As Integer 'if <0 itsstandard landscape, if >=0 it depends what landscapetype (the number) the ground has to have, will be checked via startup on plot

    Public IsSea As Boolean
    ''' <summary>
    ''' Same 100-slot length as MoveCost, and restored to it on deserialization.
    ''' </summary>
    Public DefBonus(99) As Single
    Public DefBonusMax(99) As Single
    Public CanBuildRoad As Boolean
    Public CanParadrop As Boolean
    Public CanAmph As Boolean
    ''' <summary>
    ''' The sea constructor sets 1; the default land type leaves it at 0.
    ''' </summary>
    Public RoadCostModifier As Single
    Public HidePts As Integer

    Public PreHexPicFileName As String
    Public PreHexPicID As Integer 'loaded bitmap id <--- NOTE NOT SAVED
    Public TempHexBitmap As Bitmap 'Note NOT SAVED

    Public AIBlock As Integer 'defines the block for common movement cost & defbonus.
    '0 - standard, 1 - mountain,

    Public Red As Integer
    Public Blue As Integer
    Public Green As Integer

    ''' <summary>
    ''' Deep copy made by a BinaryFormatter round trip through GetObjectData and the protected
    ''' constructor, so only the fields written there survive. Bitmap ids come back as zero and
    ''' TempHexBitmap as Nothing, and the copy shares no arrays with the original.
    ''' </summary>
    Public Function Clone() As LandscapeTypeClass
        '===> Serialize object <===
        Dim f As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream()
        f.Serialize(ms, Me)
        ' Rewinds the stream so Deserialize reads from the start of what was just written.
        ms.Position = 0
        '===> Handle the new object <===
        Dim cloneobj As LandscapeTypeClass
        ' Deserialize runs the protected constructor below, which fills the new object from the
        ' values written above.
        cloneobj = f.Deserialize(ms)
        Return cloneobj
    End Function

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteCounter", BasicSpriteCounter)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("BasicSpriteFileName2", BasicSpriteFileName2)
        info.AddValue("BasicPicFileName", BasicPicFileName)
        info.AddValue("SpecialLayer", SpecialLayer)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)
        info.AddValue("OverridesCount", OverridesCount)
        info.AddValue("OverridesZ", OverridesZ)
        info.AddValue("OverridesType", OverridesType)
        info.AddValue("MoveCost", MoveCost)
        info.AddValue("BuildGround", BuildGround)
        info.AddValue("PlotLast", PlotLast)
        info.AddValue("IsSea", IsSea)
        info.AddValue("DefBonus", DefBonus)
        info.AddValue("DefBonusMax", DefBonusMax)
        info.AddValue("CanBuildRoad", CanBuildRoad)
        info.AddValue("HidePts", HidePts)
        info.AddValue("RoadCostModifier", RoadCostModifier)
        info.AddValue("PreHexPicFileName", PreHexPicFileName)
        info.AddValue("AIBlock", AIBlock)
        info.AddValue("CanParadrop", CanParadrop)
        info.AddValue("BasicSpriteRandom", BasicSpriteRandom)
        info.AddValue("CanAmph", CanAmph)
        info.AddValue("Red", Red)
        info.AddValue("Blue", Blue)
        info.AddValue("Green", Green)
    End Sub

    'this create it again from the serialized data.
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Rebuilds the object from named values. Keys that may be absent from stored data
        ' (BasicSpriteRandom, CanAmph, Red, Green, Blue) are read in Try blocks, so a missing key
        ' falls back to a default and the rest of the load goes on.
        Dim i As Integer
        Name = info.GetString("Name")

        BasicSpriteCounter = info.GetInt32("BasicSpriteCounter")
        ' Sizes every parallel sprite array from the saved counter. The three ID arrays are not
        ' stored, so these ReDims leave them at BasicSpriteCounter + 1 zeros for LoadSprites to
        ' fill.
        ReDim BasicSpriteFileName(BasicSpriteCounter)
        ReDim BasicSpriteFileName2(BasicSpriteCounter)
        ReDim BasicPicFileName(BasicSpriteCounter)
        ReDim BasicSpriteID(BasicSpriteCounter)
        ReDim BasicSpriteID2(BasicSpriteCounter)
        ReDim BasicPicID(BasicSpriteCounter)
        ReDim PlotLast(BasicSpriteCounter)
        ReDim BasicSpriteRandom(BasicSpriteCounter)

        ' GetValue needs the target type, taken from the array just allocated, and replaces that
        ' array with the stored one, whose length is whatever was saved.
        PlotLast = info.GetValue("PlotLast", PlotLast.GetType)
        BasicSpriteFileName = info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType)
        BasicSpriteFileName2 = info.GetValue("BasicSpriteFileName2", BasicSpriteFileName2.GetType)
        BasicPicFileName = info.GetValue("BasicPicFileName", BasicPicFileName.GetType)
        ' BasicSpriteRandom already holds BasicSpriteCounter + 1 slots for the fallback loop.
        ' GetValue throws when the key is missing, and each slot is then set to -1; for example, a
        ' counter of 2 gives {-1, -1, -1}.
        Try
            BasicSpriteRandom = info.GetValue("BasicSpriteRandom", BasicSpriteRandom.GetType)
        Catch ex As Exception
            For i = 0 To BasicSpriteCounter
                BasicSpriteRandom(i) = -1
            Next
        End Try

        SpecialLayer = info.GetBoolean("SpecialLayer")
        ' Replaces the 65-slot array with the saved one. LayerSpriteID keeps its declared 65 zero
        ' slots, ready for LoadSprites.
        LayerSpriteFileName = info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType)

        OverridesCount = info.GetInt32("OverridesCount")
        ReDim OverridesType(OverridesCount)
        OverridesZ = info.GetInt32("OverridesZ")
        OverridesType = info.GetValue("OverridesType", OverridesType.GetType)

        MoveCost = info.GetValue("MoveCost", MoveCost.GetType)
        'Backward compatibility
        ReDim Preserve MoveCost(99)

        BuildGround = info.GetInt32("BuildGround")
        IsSea = info.GetBoolean("IsSea")
        DefBonus = info.GetValue("DefBonus", DefBonus.GetType)
        DefBonusMax = info.GetValue("DefBonusMax", DefBonusMax.GetType)
        'Backward compatibility
        ReDim Preserve DefBonus(99)
        ReDim Preserve DefBonusMax(99)
        ' The Boolean is read through GetInt32 and converted back by Visual Basic's implicit
        ' conversion, where any nonzero value gives True.
        CanBuildRoad = info.GetInt32("CanBuildRoad")
        HidePts = info.GetInt32("HidePts")
        RoadCostModifier = info.GetSingle("RoadCostModifier")
        PreHexPicFileName = info.GetString("PreHexPicFileName")
        AIBlock = info.GetInt32("AIBlock")
        CanParadrop = info.GetBoolean("CanParadrop")
        Try
            ' A missing key throws, and CanAmph then defaults to True.
            CanAmph = info.GetBoolean("CanAmph")
        Catch ex As Exception
            CanAmph = True
        End Try
        Try
            ' All three colours share one Try, so if any one is missing all three become -1, even
            ' those already read.
            Red = info.GetInt32("Red")
            Green = info.GetInt32("Green")
            Blue = info.GetInt32("Blue")
        Catch ex As Exception
            Red = -1
            Green = -1
            Blue = -1
        End Try

    End Sub

    ''' <summary>
    ''' Linear scan of OverridesType from 0 to OverridesCount that returns True when any entry
    ''' equals lt; duplicates do not change the result. Example: entries {0, 5} with OverridesCount
    ''' 1 give True for lt 5 and False for lt 3.
    ''' </summary>
    Public Function CheckOverride(ByVal lt As Integer) As Boolean
        If OverridesCount > -1 Then
            Dim i, a As Integer
            a = 0
            For i = 0 To OverridesCount
                If OverridesType(i) = lt Then
                    a = 1
                End If
            Next
            If a = 1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Appends lt without checking for duplicates. From an empty list (-1) the count becomes 0 and
    ''' the value lands in slot 0.
    ''' </summary>
    Public Sub AddOverride(ByVal lt As Integer)
        OverridesCount = OverridesCount + 1
        ReDim Preserve OverridesType(OverridesCount)
        OverridesType(OverridesCount) = lt
    End Sub
    ''' <summary>
    ''' Removes entry nr by shifting later entries down one and shrinking the array. Example: {3, 7,
    ''' 9} with count 2 and nr 0 becomes {7, 9, 9}, and the new count 1 trims it to {7, 9}. Removing
    ''' the last entry skips the shift; when the count drops to -1 the array keeps its old slot,
    ''' which CheckOverride ignores.
    ''' </summary>
    Public Sub RemoveOverride(ByVal nr As Integer)

        If nr < OverridesCount Then
            Dim i As Integer
            For i = nr To OverridesCount - 1
                OverridesType(i) = OverridesType(i + 1)
            Next
        End If

        OverridesCount = OverridesCount - 1
        If OverridesCount > -1 Then
            ReDim Preserve OverridesType(OverridesCount)
        End If
    End Sub

    ''' <summary>
    ''' Builds one of two built-in types chosen by hardcoded: 0 gives the fallback land type and 1
    ''' gives sea with all 64 layer sprites. Any other value leaves every field at its declared
    ''' default, with counter 0 and one empty slot in each sprite array. Only file names are set
    ''' here; no bitmap is requested until LoadSprites runs.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim i As Integer
        If hardcoded = 0 Then
            'default non defined landscape
            Name = "Default Land"
            BasicSpriteCounter = 0
            BasicSpriteFileName(0) = "default/plain/plaintrans.bmp"
            BasicSpriteFileName2(0) = "default/plain/plaintrans.bmp"
            BasicPicFileName(0) = "default/landscapepics/grasspic.png"
            PreHexPicFileName = "default/plain/plain.png"
            BasicSpriteRandom(0) = -1
            BasicSpriteID(0) = 0
            SpecialLayer = False
            ' Only the first 20 movement types get a cost; slots 20 to 99 stay 0.
            For i = 0 To 19
                MoveCost(i) = 9999
            Next
            CanParadrop = True
        End If
        If hardcoded = 1 Then
            Name = "Sea"
            CanParadrop = True
            BasicSpriteCounter = 0
            BasicSpriteFileName(0) = "default/sea/a1.png"
            BasicSpriteFileName2(0) = "default/sea/a1.png"
            BasicPicFileName(0) = "default/landscapepics/seapic.png"
            PreHexPicFileName = "default/sea/sea.png"
            BasicSpriteRandom(0) = -1
            BasicSpriteID(0) = 0
            SpecialLayer = True
            'special layers movecost/def is then the same as the layers below current ones
            LayerSpriteFileName(1) = "default/sea/a1.png"
            LayerSpriteFileName(2) = "default/sea/b1.png"
            LayerSpriteFileName(3) = "default/sea/b2.png"
            LayerSpriteFileName(4) = "default/sea/b3.png"
            LayerSpriteFileName(5) = "default/sea/b4.png"
            LayerSpriteFileName(6) = "default/sea/b5.png"
            LayerSpriteFileName(7) = "default/sea/b6.png"
            LayerSpriteFileName(8) = "default/sea/c1.png"
            LayerSpriteFileName(9) = "default/sea/c2.png"
            LayerSpriteFileName(10) = "default/sea/c3.png"
            LayerSpriteFileName(11) = "default/sea/c4.png"
            LayerSpriteFileName(12) = "default/sea/c5.png"
            LayerSpriteFileName(13) = "default/sea/c6.png"
            LayerSpriteFileName(14) = "default/sea/c7.png"
            LayerSpriteFileName(15) = "default/sea/c8.png"
            LayerSpriteFileName(16) = "default/sea/c9.png"
            LayerSpriteFileName(17) = "default/sea/c10.png"
            LayerSpriteFileName(18) = "default/sea/c11.png"
            LayerSpriteFileName(19) = "default/sea/c12.png"
            LayerSpriteFileName(20) = "default/sea/c13.png"
            LayerSpriteFileName(21) = "default/sea/c14.png"
            LayerSpriteFileName(22) = "default/sea/c15.png"
            LayerSpriteFileName(23) = "default/sea/d1.png"
            LayerSpriteFileName(24) = "default/sea/d2.png"
            LayerSpriteFileName(25) = "default/sea/d3.png"
            LayerSpriteFileName(26) = "default/sea/d4.png"
            LayerSpriteFileName(27) = "default/sea/d5.png"
            LayerSpriteFileName(28) = "default/sea/d6.png"
            LayerSpriteFileName(29) = "default/sea/d7.png"
            LayerSpriteFileName(30) = "default/sea/d8.png"
            LayerSpriteFileName(31) = "default/sea/d9.png"
            LayerSpriteFileName(32) = "default/sea/d10.png"
            LayerSpriteFileName(33) = "default/sea/d11.png"
            LayerSpriteFileName(34) = "default/sea/d12.png"
            LayerSpriteFileName(35) = "default/sea/d13.png"
            LayerSpriteFileName(36) = "default/sea/d14.png"
            LayerSpriteFileName(37) = "default/sea/d15.png"
            LayerSpriteFileName(38) = "default/sea/d16.png"
            LayerSpriteFileName(39) = "default/sea/d17.png"
            LayerSpriteFileName(40) = "default/sea/d18.png"
            LayerSpriteFileName(41) = "default/sea/d19.png"
            LayerSpriteFileName(42) = "default/sea/d20.png"
            LayerSpriteFileName(43) = "default/sea/e1.png"
            LayerSpriteFileName(44) = "default/sea/e2.png"
            LayerSpriteFileName(45) = "default/sea/e3.png"
            LayerSpriteFileName(46) = "default/sea/e4.png"
            LayerSpriteFileName(47) = "default/sea/e5.png"
            LayerSpriteFileName(48) = "default/sea/e6.png"
            LayerSpriteFileName(49) = "default/sea/e7.png"
            LayerSpriteFileName(50) = "default/sea/e8.png"
            LayerSpriteFileName(51) = "default/sea/e9.png"
            LayerSpriteFileName(52) = "default/sea/e10.png"
            LayerSpriteFileName(53) = "default/sea/e11.png"
            LayerSpriteFileName(54) = "default/sea/e12.png"
            LayerSpriteFileName(55) = "default/sea/e13.png"
            LayerSpriteFileName(56) = "default/sea/e14.png"
            LayerSpriteFileName(57) = "default/sea/e15.png"
            LayerSpriteFileName(58) = "default/sea/f1.png"
            LayerSpriteFileName(59) = "default/sea/f2.png"
            LayerSpriteFileName(60) = "default/sea/f3.png"
            LayerSpriteFileName(61) = "default/sea/f4.png"
            LayerSpriteFileName(62) = "default/sea/f5.png"
            LayerSpriteFileName(63) = "default/sea/f6.png"
            LayerSpriteFileName(64) = "default/sea/g1.png"
            'overriding
            OverridesCount = 0
            OverridesType(0) = 0
            OverridesZ = 100
            'set road cost modifier
            RoadCostModifier = 1
            ' 999 here, against 9999 for the default land type.
            For i = 0 To 19
                MoveCost(i) = 999
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills layer slots 1 to 64 from dirstring and extstring using the fixed scheme a1, b1-b6,
    ''' c1-c15, d1-d20, e1-e15, f1-f6 and g1 (1+6+15+20+15+6+1 = 64), then loads them. Example:
    ''' "default/sea" with ".png" puts "default/sea/b3.png" in slot 4. It does not set SpecialLayer.
    ''' </summary>
    Public Sub AutoLoadSpecial(ByVal dirstring As String, ByVal extstring As String)
        LayerSpriteFileName(1) = dirstring + "/a1" + extstring
        LayerSpriteFileName(2) = dirstring + "/b1" + extstring
        LayerSpriteFileName(3) = dirstring + "/b2" + extstring
        LayerSpriteFileName(4) = dirstring + "/b3" + extstring
        LayerSpriteFileName(5) = dirstring + "/b4" + extstring
        LayerSpriteFileName(6) = dirstring + "/b5" + extstring
        LayerSpriteFileName(7) = dirstring + "/b6" + extstring
        LayerSpriteFileName(8) = dirstring + "/c1" + extstring
        LayerSpriteFileName(9) = dirstring + "/c2" + extstring
        LayerSpriteFileName(10) = dirstring + "/c3" + extstring
        LayerSpriteFileName(11) = dirstring + "/c4" + extstring
        LayerSpriteFileName(12) = dirstring + "/c5" + extstring
        LayerSpriteFileName(13) = dirstring + "/c6" + extstring
        LayerSpriteFileName(14) = dirstring + "/c7" + extstring
        LayerSpriteFileName(15) = dirstring + "/c8" + extstring
        LayerSpriteFileName(16) = dirstring + "/c9" + extstring
        LayerSpriteFileName(17) = dirstring + "/c10" + extstring
        LayerSpriteFileName(18) = dirstring + "/c11" + extstring
        LayerSpriteFileName(19) = dirstring + "/c12" + extstring
        LayerSpriteFileName(20) = dirstring + "/c13" + extstring
        LayerSpriteFileName(21) = dirstring + "/c14" + extstring
        LayerSpriteFileName(22) = dirstring + "/c15" + extstring
        LayerSpriteFileName(23) = dirstring + "/d1" + extstring
        LayerSpriteFileName(24) = dirstring + "/d2" + extstring
        LayerSpriteFileName(25) = dirstring + "/d3" + extstring
        LayerSpriteFileName(26) = dirstring + "/d4" + extstring
        LayerSpriteFileName(27) = dirstring + "/d5" + extstring
        LayerSpriteFileName(28) = dirstring + "/d6" + extstring
        LayerSpriteFileName(29) = dirstring + "/d7" + extstring
        LayerSpriteFileName(30) = dirstring + "/d8" + extstring
        LayerSpriteFileName(31) = dirstring + "/d9" + extstring
        LayerSpriteFileName(32) = dirstring + "/d10" + extstring
        LayerSpriteFileName(33) = dirstring + "/d11" + extstring
        LayerSpriteFileName(34) = dirstring + "/d12" + extstring
        LayerSpriteFileName(35) = dirstring + "/d13" + extstring
        LayerSpriteFileName(36) = dirstring + "/d14" + extstring
        LayerSpriteFileName(37) = dirstring + "/d15" + extstring
        LayerSpriteFileName(38) = dirstring + "/d16" + extstring
        LayerSpriteFileName(39) = dirstring + "/d17" + extstring
        LayerSpriteFileName(40) = dirstring + "/d18" + extstring
        LayerSpriteFileName(41) = dirstring + "/d19" + extstring
        LayerSpriteFileName(42) = dirstring + "/d20" + extstring
        LayerSpriteFileName(43) = dirstring + "/e1" + extstring
        LayerSpriteFileName(44) = dirstring + "/e2" + extstring
        LayerSpriteFileName(45) = dirstring + "/e3" + extstring
        LayerSpriteFileName(46) = dirstring + "/e4" + extstring
        LayerSpriteFileName(47) = dirstring + "/e5" + extstring
        LayerSpriteFileName(48) = dirstring + "/e6" + extstring
        LayerSpriteFileName(49) = dirstring + "/e7" + extstring
        LayerSpriteFileName(50) = dirstring + "/e8" + extstring
        LayerSpriteFileName(51) = dirstring + "/e9" + extstring
        LayerSpriteFileName(52) = dirstring + "/e10" + extstring
        LayerSpriteFileName(53) = dirstring + "/e11" + extstring
        LayerSpriteFileName(54) = dirstring + "/e12" + extstring
        LayerSpriteFileName(55) = dirstring + "/e13" + extstring
        LayerSpriteFileName(56) = dirstring + "/e14" + extstring
        LayerSpriteFileName(57) = dirstring + "/e15" + extstring
        LayerSpriteFileName(58) = dirstring + "/f1" + extstring
        LayerSpriteFileName(59) = dirstring + "/f2" + extstring
        LayerSpriteFileName(60) = dirstring + "/f3" + extstring
        LayerSpriteFileName(61) = dirstring + "/f4" + extstring
        LayerSpriteFileName(62) = dirstring + "/f5" + extstring
        LayerSpriteFileName(63) = dirstring + "/f6" + extstring
        LayerSpriteFileName(64) = dirstring + "/g1" + extstring
        ' Slots whose id is above 0 are reloaded in place with the new path; the rest get a fresh
        ' id.
        ReloadSpecialSprites()
    End Sub

    ''' <summary>
    ''' Hands every bitmap id this type holds back to BitmapStore: the three per-sprite ids for
    ''' indices 0 to BasicSpriteCounter, PreHexPicID, and layer slots 1 to 64 only when SpecialLayer
    ''' is True. The id fields themselves are left unchanged.
    ''' </summary>
    Public Sub Kill()
        Dim i As Integer
        If BasicSpriteCounter > -1 Then
            For i = 0 To BasicSpriteCounter
                BitmapStore.RemoveBitmapNr(BasicSpriteID(i))
                BitmapStore.RemoveBitmapNr(BasicPicID(i))
                BitmapStore.RemoveBitmapNr(BasicSpriteID2(i))
            Next
        End If
        BitmapStore.RemoveBitmapNr(PreHexPicID)
        If SpecialLayer = True Then
            For i = 1 To 64
                BitmapStore.RemoveBitmapNr(LayerSpriteID(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Grows all eight parallel arrays together so they stay at BasicSpriteCounter + 1 entries,
    ''' then registers three bitmaps for the new index. The second sprite always starts as the
    ''' default plain bitmap and is changed through ReplaceBasicSprite2. The new PlotLast entry is
    ''' False and the new BasicSpriteRandom entry is 0.
    ''' </summary>
    Public Sub AddBasicSprite(ByVal filename As String, ByVal picfilename As String)
        'doesnt remove existing , just adds a new one
        BasicSpriteCounter = BasicSpriteCounter + 1
        ReDim Preserve BasicSpriteFileName(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID(BasicSpriteCounter)
        ReDim Preserve BasicSpriteFileName2(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID2(BasicSpriteCounter)
        ReDim Preserve BasicPicFileName(BasicSpriteCounter)
        ReDim Preserve BasicPicID(BasicSpriteCounter)
        ReDim Preserve PlotLast(BasicSpriteCounter)
        ReDim Preserve BasicSpriteRandom(BasicSpriteCounter)

        'This is the one which counts for the lookup
        BasicSpriteFileName(BasicSpriteCounter) = filename
        ' AddFile returns the bitmap id stored next to the name; every load in this class passes
        ' False.
        BasicSpriteID(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName(BasicSpriteCounter), False)

        ' And then this one..
        BasicSpriteFileName2(BasicSpriteCounter) = "default/plain/plain.bmp"
        BasicSpriteID2(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName2(BasicSpriteCounter), False)

        BasicPicFileName(BasicSpriteCounter) = picfilename
        BasicPicID(BasicSpriteCounter) = BitmapStore.AddFile(BasicPicFileName(BasicSpriteCounter), False)
    End Sub

    ''' <summary>
    ''' nr must be 0 to BasicSpriteCounter. ReloadFile gets the old id with the new name, and its
    ''' result replaces the stored id, so name and id stay paired.
    ''' </summary>
    Public Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)
        BasicSpriteFileName(nr) = filename
        BasicSpriteID(nr) = BitmapStore.ReloadFile(BasicSpriteID(nr), filename)
    End Sub

    Public Sub ReplaceBasicSprite2(ByVal nr As Integer, ByVal filename As String)
        BasicSpriteFileName2(nr) = filename
        BasicSpriteID2(nr) = BitmapStore.ReloadFile(BasicSpriteID2(nr), filename)
    End Sub

    Public Sub ReplacePicSprite(ByVal nr As Integer, ByVal filename As String)
        BasicPicFileName(nr) = filename
        BasicPicID(nr) = BitmapStore.ReloadFile(BasicPicID(nr), filename)
    End Sub

    Public Sub ReplacePreHexPicSprite(ByVal filename As String)
        PreHexPicFileName = filename
        PreHexPicID = BitmapStore.ReloadFile(PreHexPicID, filename)
    End Sub

    ''' <summary>
    ''' Slots 1 to 64 are the ones LoadSprites, Kill and ReloadSpecialSprites cover; slot 0 is
    ''' skipped by all three.
    ''' </summary>
    Public Sub ReplaceSpecialSprite(ByVal nr As Integer, ByVal filename As String)
        LayerSpriteFileName(nr) = filename
        LayerSpriteID(nr) = BitmapStore.ReloadFile(LayerSpriteID(nr), filename)
    End Sub

    ''' <summary>
    ''' Requests a bitmap id for every stored file name and overwrites the id fields, which restores
    ''' ids after deserialization or Clone. Layer slots are loaded only when SpecialLayer is True,
    ''' while PreHexPicID is always loaded. Ids already held are overwritten without being released.
    ''' </summary>
    Public Sub LoadSprites()
        Dim i As Integer
        If BasicSpriteCounter > -1 Then
            For i = 0 To BasicSpriteCounter
                BasicSpriteID(i) = BitmapStore.AddFile(BasicSpriteFileName(i), False)
                BasicSpriteID2(i) = BitmapStore.AddFile(BasicSpriteFileName2(i), False)
                BasicPicID(i) = BitmapStore.AddFile(BasicPicFileName(i), False)
            Next
        End If
        If SpecialLayer = True Then
            For i = 1 To 64
                LayerSpriteID(i) = BitmapStore.AddFile(LayerSpriteFileName(i), False)
            Next
        End If
        PreHexPicID = BitmapStore.AddFile(PreHexPicFileName, False)
    End Sub

    ''' <summary>
    ''' Treats an id above 0 as already loaded and reloads it in place with the current file name; 0
    ''' or below gets a fresh AddFile. It runs over slots 1 to 64 whether or not SpecialLayer is
    ''' set.
    ''' </summary>
    Public Sub ReloadSpecialSprites()
        Dim i As Integer
        For i = 1 To 64
            If LayerSpriteID(i) > 0 Then
                LayerSpriteID(i) = BitmapStore.ReloadFile(LayerSpriteID(i), LayerSpriteFileName(i))
            Else
                LayerSpriteID(i) = BitmapStore.AddFile(LayerSpriteFileName(i), False)
            End If
        Next
    End Sub


End Class
