''' <summary>
''' A playable card. Playing it costs PPCost political points (-1 is shown as "N/A") and runs
''' event ExecuteEvent (-1 = none) with TempVar0/TempVar1 as seeds (-1 = not seeded).
''' </summary>
<Serializable()> Public Class ActionCardClass
    Implements System.Runtime.Serialization.ISerializable

    Public Title As String
    Public Text As String 'body text, may hold the tags CustomBitmapClass.DrawActionCard fills in
    Public PPCost As Integer
    Public ExecuteEvent As Integer 'event number, -1 = none
    Public TempVar0 As Integer
    Public TempVar1 As Integer
    Public EventPicNr As Integer 'index into DataClass.EventPicNr, -1 = no picture
    Public ColorScheme As Integer '0 to 4 selects card background CARD1 to CARD5

    ''' <summary>
    ''' Deep copy through GetObjectData and the serialization constructor.
    ''' </summary>
    Public Function Clone() As ActionCardClass
        Dim f As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream()
        f.Serialize(ms, Me)
        ms.Position = 0
        Return CType(f.Deserialize(ms), ActionCardClass)
    End Function

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Title", Title)
        info.AddValue("Text", Text)
        info.AddValue("PPCost", PPCost)
        info.AddValue("ExecuteEvent", ExecuteEvent)
        info.AddValue("TempVar0", TempVar0)
        info.AddValue("TempVar1", TempVar1)
        info.AddValue("EventPicNr", EventPicNr)
        info.AddValue("ColorScheme", ColorScheme)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Title = info.GetString("Title")
        Text = info.GetString("Text")
        PPCost = info.GetInt32("PPCost")
        ExecuteEvent = info.GetInt32("ExecuteEvent")
        TempVar0 = info.GetInt32("TempVar0")
        TempVar1 = info.GetInt32("TempVar1")
        EventPicNr = info.GetInt32("EventPicNr")
        ColorScheme = info.GetInt32("ColorScheme")
    End Sub

    ''' <summary>
    ''' A new card titled "New Card", costing 0, with no event, no seeds and no picture.
    ''' </summary>
    Public Sub New()
        Title = "New Card"
        Text = ""
        PPCost = 0
        ExecuteEvent = -1
        TempVar0 = -1
        TempVar1 = -1
        EventPicNr = -1
        ColorScheme = 0
    End Sub
End Class
