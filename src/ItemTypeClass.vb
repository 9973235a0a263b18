''' <summary>
''' Something a location can produce: troops of an SF type, supply, political points or a regime
''' slot value. The requirement and cost lists have five slots (0 to 4); a slot holding -1 is
''' unused. PeopleGroup is indexed by people group (0 to 99).
''' </summary>
<Serializable()> Public Class ItemTypeClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public ItemGroup As Integer 'must be allowed by LocationTypeClass.ItemGroup of the producing location
    Public PeopleGroup(99) As Boolean 'people groups that may produce it
    Public ProdWeight As Integer 'production points per item
    Public Multiplier As Integer 'items delivered per item produced

    Public IsSFType As Integer 'SF type delivered to the HQ, -1 = none
    Public IsSupply As Boolean
    Public IsResPt As Boolean 'political / research points
    Public IsRegimeSlot As Integer 'regime slot raised by the quantity produced, -1 = none
    Public Blocks As Integer 'item type this one replaces and blocks, -1 = none

    Public ResFieldNeeded(4) As Integer 'research fields the regime must have
    Public RegimeSlotsNeeded(4) As Integer 'regime slots that must hold at least ...Qty
    Public RegimeSlotsNeededQty(4) As Integer
    Public GameSlotsNeeded(4) As Integer 'game slots that must hold at least ...Qty
    Public GameSlotsNeededQty(4) As Integer
    Public RegimeSlotsCost(4) As Integer 'regime slots charged ...Qty per item produced
    Public RegimeSlotsCostQty(4) As Integer

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("ItemGroup", ItemGroup)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("ProdWeight", ProdWeight)
        info.AddValue("Multiplier", Multiplier)
        info.AddValue("IsSFType", IsSFType)
        info.AddValue("IsSupply", IsSupply)
        info.AddValue("IsResPt", IsResPt)
        info.AddValue("IsRegimeSlot", IsRegimeSlot)
        info.AddValue("Blocks", Blocks)
        info.AddValue("ResFieldNeeded", ResFieldNeeded)
        info.AddValue("RegimeSlotsNeeded", RegimeSlotsNeeded)
        info.AddValue("RegimeSlotsNeededQty", RegimeSlotsNeededQty)
        info.AddValue("GameSlotsNeeded", GameSlotsNeeded)
        info.AddValue("GameSlotsNeededQty", GameSlotsNeededQty)
        info.AddValue("RegimeSlotsCost", RegimeSlotsCost)
        info.AddValue("RegimeSlotsCostQty", RegimeSlotsCostQty)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")
        ItemGroup = info.GetInt32("ItemGroup")
        PeopleGroup = CType(info.GetValue("PeopleGroup", PeopleGroup.GetType), Boolean())
        ReDim Preserve PeopleGroup(99)
        ProdWeight = info.GetInt32("ProdWeight")
        Multiplier = info.GetInt32("Multiplier")
        IsSFType = info.GetInt32("IsSFType")
        IsSupply = info.GetBoolean("IsSupply")
        IsResPt = info.GetBoolean("IsResPt")
        IsRegimeSlot = info.GetInt32("IsRegimeSlot")
        Blocks = info.GetInt32("Blocks")
        ResFieldNeeded = CType(info.GetValue("ResFieldNeeded", ResFieldNeeded.GetType), Integer())
        RegimeSlotsNeeded = CType(info.GetValue("RegimeSlotsNeeded", RegimeSlotsNeeded.GetType), Integer())
        RegimeSlotsNeededQty = CType(info.GetValue("RegimeSlotsNeededQty", RegimeSlotsNeededQty.GetType), Integer())
        GameSlotsNeeded = CType(info.GetValue("GameSlotsNeeded", GameSlotsNeeded.GetType), Integer())
        GameSlotsNeededQty = CType(info.GetValue("GameSlotsNeededQty", GameSlotsNeededQty.GetType), Integer())
        RegimeSlotsCost = CType(info.GetValue("RegimeSlotsCost", RegimeSlotsCost.GetType), Integer())
        RegimeSlotsCostQty = CType(info.GetValue("RegimeSlotsCostQty", RegimeSlotsCostQty.GetType), Integer())
    End Sub

    ''' <summary>
    ''' Every requirement and cost slot starts unused (-1), and the item is not linked to anything.
    ''' With 0 it also gets a name, weight 10 per item and all people groups allowed.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim i As Integer
        Name = ""
        IsSFType = -1
        IsRegimeSlot = -1
        Blocks = -1
        Multiplier = 1
        ProdWeight = 1
        For i = 0 To 4
            ResFieldNeeded(i) = -1
            RegimeSlotsNeeded(i) = -1
            GameSlotsNeeded(i) = -1
            RegimeSlotsCost(i) = -1
        Next
        If hardcoded = 0 Then
            Name = "New Item"
            ItemGroup = 0
            ProdWeight = 10
            For i = 0 To 99
                PeopleGroup(i) = True
            Next
        End If
    End Sub

    ''' <summary>Item types hold no bitmaps.</summary>
    Public Sub Kill()

    End Sub

    ''' <summary>Item types hold no bitmaps.</summary>
    Public Sub LoadSprites()

    End Sub
End Class
