''' <summary>
''' The one bridge kind of a scenario (DataClass.BridgeObj(0)), drawn on a hex side with one image
''' per side (0 to 5). The sprite IDs are only handles for the current run and are never saved.
''' </summary>
<Serializable()> Public Class BridgeClass
    Implements System.Runtime.Serialization.ISerializable

    Public BasicSpriteFileName(5) As String
    Public BasicSpriteID(5) As Integer 'loaded bitmap ids, not saved
    ''' <summary>Base engineering points to build a bridge, scaled by the landscape's RoadCostModifier and the river's BridgeCostModifier.</summary>
    Public EPCost As Integer

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("EPCost", EPCost)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())
        EPCost = info.GetInt32("EPCost")
    End Sub

    ''' <summary>
    ''' 0 builds the default bridge costing 10 EP. Any other value leaves every field at its default.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        If hardcoded = 0 Then
            BasicSpriteFileName(0) = "default/bridge/bridge 1.png"
            BasicSpriteFileName(1) = "default/bridge/bridge 2.png"
            BasicSpriteFileName(2) = "default/bridge/bridge 3.png"
            BasicSpriteFileName(3) = "default/bridge/bridge 4.png"
            BasicSpriteFileName(4) = "default/bridge/bridge 5.png"
            BasicSpriteFileName(5) = "default/bridge/bridge 6.png"
            EPCost = 10
        End If
    End Sub

    Public Sub LoadSprites()
        Dim i As Integer
        For i = 0 To 5
            BasicSpriteID(i) = BitmapStore.AddFile(BasicSpriteFileName(i), False)
        Next
    End Sub
End Class
