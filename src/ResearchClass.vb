' Holds one research field's name, description, 100-entry point-cost table and integer settings,
' and saves and restores them through custom serialization under fixed key names; GetObjectData
' writes the values that the protected constructor reads back.
Imports System.Runtime.Serialization
<Serializable()> Public Class ResearchClass
    Implements ISerializable
    Public Name As String
    Public Text As String
    Public PointCost(99) As Integer
    Public SFTypePic As Integer
    Public PreReq As Integer
    Public PreReq2 As Integer
    Public Blocks As Integer
    Public TechLevel As Integer
    ''' <summary>
    ''' The key strings must match those read in the protected constructor, or deserialization fails
    ''' to find them.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Text", Text)
        info.AddValue("PointCost", PointCost)
        info.AddValue("SFTypePic", SFTypePic)
        info.AddValue("PreReq", PreReq)
        info.AddValue("PreReq2", PreReq2)
        info.AddValue("Blocks", Blocks)
        info.AddValue("TechLevel", TechLevel)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Text = info.GetString("Text")
        PointCost = info.GetValue("PointCost", PointCost.GetType())
        ' Resizes the loaded array to indices 0–99: a shorter stored array gets zero-filled
        ' entries and a longer one is truncated.
        ReDim Preserve PointCost(99)
        SFTypePic = info.GetInt32("SFTypePic")
        PreReq = info.GetInt32("PreReq")
        PreReq2 = info.GetInt32("PreReq2")
        Blocks = info.GetInt32("Blocks")
        TechLevel = info.GetInt32("TechLevel")
    End Sub
    Public Sub New(ByVal hardcoded As Integer)
        ' Only 0 fills defaults; any other value leaves strings Nothing and numbers zero.
        If hardcoded = 0 Then
            Name = "A default Research Field"
            Text = "Description..."
            ' Only the first 20 of the 100 costs become 10; indices 20–99 stay 0.
            For i = 0 To 19
                PointCost(i) = 10
            Next
            SFTypePic = -1
            PreReq = -1
            PreReq2 = -1
            Blocks = -1
            TechLevel = -1
        End If
    End Sub
    Public Sub Kill()
    End Sub
    Sub LoadSprites()
    End Sub
End Class
