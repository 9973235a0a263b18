''' <summary>
''' A location (town, port, factory ...) placed on hex X, Y. Its rules come from
''' LocationTypeClass Type. The four production slots (0 to 3) each name an item type (-1 = none),
''' the share of production points it gets, and the points carried over to the next turn.
''' </summary>
<Serializable()> Public Class LocationClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public X As Integer
    Public Y As Integer
    Public Type As Integer 'location type number
    Public People As Integer 'people number
    Public HQ As Integer 'unit receiving the production, -1 = none
    Public StructuralPts As Integer
    Public Production(3) As Integer 'item type per slot, -1 = none
    Public ProdPercent(3) As Integer
    Public ProdPointRemainder(3) As Integer

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Type", Type)
        info.AddValue("People", People)
        info.AddValue("HQ", HQ)
        info.AddValue("StructuralPts", StructuralPts)
        info.AddValue("Production", Production)
        info.AddValue("ProdPercent", ProdPercent)
        info.AddValue("ProdPointRemainder", ProdPointRemainder)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Type = info.GetInt32("Type")
        People = info.GetInt32("People")
        HQ = info.GetInt32("HQ")
        StructuralPts = info.GetInt32("StructuralPts")
        Production = CType(info.GetValue("Production", Production.GetType), Integer())
        ProdPercent = CType(info.GetValue("ProdPercent", ProdPercent.GetType), Integer())
        ProdPointRemainder = CType(info.GetValue("ProdPointRemainder", ProdPointRemainder.GetType), Integer())
    End Sub

    ''' <summary>
    ''' Callers set X, Y, Type, People and StructuralPts right after creating one. Production
    ''' starts empty in every slot and no HQ is set, whatever hardcoded is.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim i As Integer
        Name = ""
        HQ = -1
        For i = 0 To 3
            Production(i) = -1
            ProdPercent(i) = 0
            ProdPointRemainder(i) = 0
        Next
    End Sub

    ''' <summary>Locations hold no bitmaps.</summary>
    Public Sub Kill()

    End Sub

    ''' <summary>Locations hold no bitmaps.</summary>
    Public Sub LoadSprites()

    End Sub
End Class
