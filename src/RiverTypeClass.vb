''' <summary>
''' A river type, drawn on hex sides. BasicSpriteFileName(side) is one image per hex side (0 to 5);
''' it may be a strip of 64x48 variants side by side, of which the map picks one per hex pair.
''' The sprite IDs are only handles for the current run and are never saved.
''' </summary>
<Serializable()> Public Class RiverTypeClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public BasicSpriteFileName(5) As String
    Public BasicSpriteID(5) As Integer 'loaded bitmap ids, not saved

    Public MovePenalty(99) As Integer 'AP added for crossing without a bridge, by move type
    Public AttackPenalty(99) As Single 'fraction taken off an attacker's defence when it attacks across, by unit group
    Public BridgeCostModifier As Single 'scales bridge EP cost and bridge structural points

    ''' <summary>
    ''' BasicSpriteID is not written, so LoadSprites must run after loading to get valid IDs.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("MovePenalty", MovePenalty)
        info.AddValue("AttackPenalty", AttackPenalty)
        info.AddValue("BridgeCostModifier", BridgeCostModifier)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())
        MovePenalty = CType(info.GetValue("MovePenalty", MovePenalty.GetType), Integer())
        ReDim Preserve MovePenalty(99)
        AttackPenalty = CType(info.GetValue("AttackPenalty", AttackPenalty.GetType), Single())
        ReDim Preserve AttackPenalty(99)
        BridgeCostModifier = info.GetSingle("BridgeCostModifier")
    End Sub

    ''' <summary>
    ''' 0 builds the default river: 20 AP to cross for every move type, a 30% attack penalty for
    ''' every unit group and normal bridge costs. Any other value leaves every field at its default.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim i As Integer
        If hardcoded = 0 Then
            Name = "Default River"
            BasicSpriteFileName(0) = "default/river/river 1.png"
            BasicSpriteFileName(1) = "default/river/river 2.png"
            BasicSpriteFileName(2) = "default/river/river 3.png"
            BasicSpriteFileName(3) = "default/river/river 4.png"
            BasicSpriteFileName(4) = "default/river/river 5.png"
            BasicSpriteFileName(5) = "default/river/river 6.png"
            For i = 0 To 99
                MovePenalty(i) = 20
                AttackPenalty(i) = 0.3F
            Next
            BridgeCostModifier = 1
        End If
    End Sub

    ''' <summary>
    ''' Frees the six bitmaps named by BasicSpriteID, so it expects LoadSprites to have run.
    ''' </summary>
    Public Sub Kill()
        Dim i As Integer
        For i = 0 To 5
            BitmapStore.RemoveBitmapNr(BasicSpriteID(i))
        Next
    End Sub

    Public Sub LoadSprites()
        Dim i As Integer
        For i = 0 To 5
            BasicSpriteID(i) = BitmapStore.AddFile(BasicSpriteFileName(i), False)
        Next
    End Sub
End Class
