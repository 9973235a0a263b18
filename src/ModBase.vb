''' <summary>
''' Two serializable data classes are defined here, each writing every field by name in
''' GetObjectData and reading it back in a protected constructor that the binary formatter calls on
''' load. On load, each array is forced to a fixed length of 100 entries. Fields that older saved
''' data may lack are given fallback values instead of failing the load. A constructor taking an
''' Integer builds a default instance when passed 0. LocationTypeClass also has Clone, which copies
''' itself through a serialize and deserialize round trip.
''' </summary>
<Serializable()> Public Class LocationTypeClass
        Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public OverdrawLTNr As Integer
    Public OverdrawSpriteNr As Integer
    ''' <summary>
    ''' Each of these arrays has indices 0 to 99, so 100 entries, and the deserialization
    ''' constructor restores exactly that length.
    ''' </summary>
    Public BuildgroundType(99) As Boolean
    Public PeopleGroup(99) As Boolean
    Public ItemGroup(99) As Boolean
    Public MaxProd As Integer
    Public IsPort As Boolean
    Public IsAirfield As Boolean
    Public StructuralPts As Integer
    Public OnDestructLT As Integer
    Public OnDestructSpriteNr As Integer
    Public AutoRecoverPts As Integer
    Public Invincible As Boolean
    Public UpgradeNr As Integer
    Public DowngradeNr As Integer
    Public LocTypeGroup As Integer
    Public MinDistance(99) As Integer
    Public Buildable As Boolean
    Public SupplyCost As Integer
    Public PPCost As Integer
    Public EPCost As Integer
    Public ZOrder As Integer

    ''' <summary>
    ''' Every key written here must be read under the same name in the deserialization constructor.
    ''' A new key also needs a Try fallback there, as ZOrder has, or data saved before it existed
    ''' will fail to load.
    ''' </summary>
    Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
        ByVal context As System.Runtime.Serialization.StreamingContext) _
        Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("OverdrawLTNr", OverdrawLTNr)
        info.AddValue("OverdrawSpriteNr", OverdrawSpriteNr)
        info.AddValue("BuildgroundType", BuildgroundType)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("ItemGroup", ItemGroup)
        info.AddValue("MaxProd", MaxProd)
        info.AddValue("IsPort", IsPort)
        info.AddValue("IsAirfield", IsAirfield)
        info.AddValue("StructuralPts", StructuralPts)
        info.AddValue("OnDestructLT", OnDestructLT)
        info.AddValue("OnDestructSpriteNr", OnDestructSpriteNr)
        info.AddValue("AutoRecoverPts", AutoRecoverPts)
        info.AddValue("LocTypeGroup", LocTypeGroup)
        info.AddValue("MinDistance", MinDistance)
        info.AddValue("Buildable", Buildable)
        info.AddValue("EPCost", EPCost)
        info.AddValue("Invincible", Invincible)
        info.AddValue("UpgradeNr", UpgradeNr)
        info.AddValue("DowngradeNr", DowngradeNr)
        info.AddValue("SupplyCost", SupplyCost)
        info.AddValue("PPCost", PPCost)
        info.AddValue("ZOrder", ZOrder)
    End Sub
    ''' <summary>
    ''' Field initializers have already created the 100-entry arrays when this runs, so
    ''' BuildgroundType.GetType and the other GetType calls give valid array types to GetValue.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New()
        Name = CType(info.GetString("Name"), String)
        OverdrawLTNr = CType(info.GetInt32("OverdrawLTNr"), Integer)
        OverdrawSpriteNr = CType(info.GetInt32("OverdrawSpriteNr"), Integer)
        BuildgroundType = CType(info.GetValue("BuildgroundType", BuildgroundType.GetType), Boolean())
        ' ReDim Preserve normalises the length. A stored 20-entry array keeps its 20 values and
        ' gains indices 20 to 99 as False, while a longer array is cut to 100 entries.
        ReDim Preserve BuildgroundType(99)
        PeopleGroup = CType(info.GetValue("PeopleGroup", PeopleGroup.GetType), Boolean())
        ReDim Preserve PeopleGroup(99)
        ItemGroup = CType(info.GetValue("ItemGroup", ItemGroup.GetType), Boolean())
        ReDim Preserve ItemGroup(99)
        MaxProd = CType(info.GetInt32("MaxProd"), Integer)
        IsPort = CType(info.GetBoolean("IsPort"), Boolean)
        IsAirfield = CType(info.GetBoolean("IsAirfield"), Boolean)
        StructuralPts = CType(info.GetInt32("StructuralPts"), Integer)
        OnDestructLT = CType(info.GetInt32("OnDestructLT"), Integer)
        OnDestructSpriteNr = CType(info.GetInt32("OnDestructSpriteNr"), Integer)
        AutoRecoverPts = CType(info.GetInt32("AutoRecoverPts"), Integer)
        LocTypeGroup = CType(info.GetInt32("LocTypeGroup"), Integer)
        MinDistance = CType(info.GetValue("MinDistance", MinDistance.GetType), Integer())
        ReDim Preserve MinDistance(99)
        Buildable = CType(info.GetBoolean("Buildable"), Boolean)
        EPCost = CType(info.GetInt32("EPCost"), Integer)
        Invincible = CType(info.GetBoolean("Invincible"), Boolean)
        UpgradeNr = CType(info.GetInt32("UpgradeNr"), Integer)
        DowngradeNr = CType(info.GetInt32("DowngradeNr"), Integer)

        ' temp
        UpgradeNr = -1
        DowngradeNr = -1

        SupplyCost = CType(info.GetInt32("SupplyCost"), Integer)
        PPCost = CType(info.GetInt32("PPCost"), Integer)
        ' GetInt32 throws when the key is absent, so data saved without ZOrder loads with ZOrder
        ' 0.
        Try
            ZOrder = CType(info.GetInt32("ZOrder"), Integer)
        Catch ex As Exception
            ZOrder = 0
        End Try
    End Sub
    ''' <summary>
    ''' Only hardcoded = 0 fills in defaults. Any other value leaves Name as Nothing, numbers at 0
    ''' and every flag False.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        If hardcoded = 0 Then
            Name = "Default Loc Type"

            OverdrawLTNr = 0
            OverdrawSpriteNr = 0

            ' Only the first 20 entries here, and the first 40 in the next loop, are set
            ' explicitly. The remaining indices keep the False default of a new Boolean array.
            For t = 0 To 19
                BuildgroundType(t) = False
                PeopleGroup(t) = False
            Next
            For t = 0 To 39
                ItemGroup(t) = False
            Next
            MaxProd = 1000
        End If
    End Sub
    ''' <summary>
    ''' The copy passes through GetObjectData and the deserialization constructor, so its arrays are
    ''' separate objects and it receives the same load-time adjustments as data read from a file.
    ''' </summary>
    Function Clone() As LocationTypeClass
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream

        bf.Serialize(ms, Me)
        ' The stream must be rewound after writing, otherwise Deserialize starts reading at the
        ' end and finds no data.
        ms.Position = 0

        Clone = CType(bf.Deserialize(ms), LocationTypeClass)

    End Function
    Sub Kill()

    End Sub
    Sub LoadSprites()

    End Sub
End Class

''' <summary>
''' Per-group values are held in 100-entry arrays, with the same by-name save and load rules as
''' LocationTypeClass.
''' </summary>
<Serializable()> Public Class PeopleClass
        Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public PeopleGroup As Integer
    Public BaseMorale(99) As Integer
    Public ProdMod(99) As Single
    Public BattleForMod(99) As Single
    Public BattleVSMod(99) As Single
    Public PolPts As Integer
    Public RegCol As Integer
    Public Red As Integer
    Public Blue As Integer
    Public Green As Integer

    ''' <summary>
    ''' Keys must match the names read back in the deserialization constructor. Red, Green and Blue
    ''' are the only ones with a fallback for older data.
    ''' </summary>
    Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
        ByVal context As System.Runtime.Serialization.StreamingContext) _
        Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("BaseMorale", BaseMorale)
        info.AddValue("ProdMod", ProdMod)
        info.AddValue("PolPts", PolPts)
        info.AddValue("BattleForMod", BattleForMod)
        info.AddValue("BattleVSMod", BattleVSMod)
        info.AddValue("RegCol", RegCol)
        info.AddValue("Red", Red)
        info.AddValue("Blue", Blue)
        info.AddValue("Green", Green)
    End Sub
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New()
        Name = CType(info.GetString("Name"), String)
        PeopleGroup = CType(info.GetInt32("PeopleGroup"), Integer)
        BaseMorale = CType(info.GetValue("BaseMorale", BaseMorale.GetType), Integer())
        ' Padding works the same way for the Integer and Single arrays: a short stored array gains
        ' trailing zeros up to index 99.
        ReDim Preserve BaseMorale(99)
        ProdMod = CType(info.GetValue("ProdMod", ProdMod.GetType), Single())
        ReDim Preserve ProdMod(99)
        PolPts = CType(info.GetInt32("PolPts"), Integer)
        BattleForMod = CType(info.GetValue("BattleForMod", BattleForMod.GetType), Single())
        ReDim Preserve BattleForMod(99)
        BattleVSMod = CType(info.GetValue("BattleVSMod", BattleVSMod.GetType), Single())
        ReDim Preserve BattleVSMod(99)
        RegCol = CType(info.GetInt32("RegCol"), Integer)
        ' All three reads share one Try. If any key is missing, all three become -1, even ones
        ' already read, so a colour is either complete or marked unset.
        Try
            Red = CType(info.GetInt32("Red"), Integer)
            Green = CType(info.GetInt32("Green"), Integer)
            Blue = CType(info.GetInt32("Blue"), Integer)
        Catch ex As Exception
            Red = -1
            Green = -1
            Blue = -1
        End Try
    End Sub
    ''' <summary>
    ''' With 0, the first 20 entries get morale 50 and neutral 1.0 multipliers. Indices 20 to 99
    ''' stay at 0, so their modifiers are 0.0 rather than 1.0.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        If hardcoded = 0 Then
            Name = "Universals"
            PeopleGroup = 0
            For t = 0 To 19
                BaseMorale(t) = 50
                ProdMod(t) = 1.0F
                BattleForMod(t) = 1.0F
                BattleVSMod(t) = 1.0F
            Next
            RegCol = -1
            Red = -1
            Green = -1
            Blue = -1
        End If
    End Sub
    Sub Kill()

    End Sub
    Sub LoadSprites()

    End Sub
End Class
