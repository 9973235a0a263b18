''' <summary>
''' A scripted event: lines CommandList(0 to CommandCounter) run by EventRelatedClass
''' (CommandCounter -1 = no lines). DoCheckEvents(mode) runs the events whose CheckMode equals mode
''' and that are not Blocked; ExecBlockEvent sets Blocked so an event runs only once.
''' </summary>
<Serializable()> Public Class EventClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public CheckMode As Integer
    Public Blocked As Boolean
    Public CommandCounter As Integer
    Public CommandList(0) As CommandClass

    ''' <summary>
    ''' Deep copy through GetObjectData and the serialization constructor, so the copy's command
    ''' lines are new objects.
    ''' </summary>
    Public Function Clone() As EventClass
        Dim f As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream()
        f.Serialize(ms, Me)
        ms.Position = 0
        Return CType(f.Deserialize(ms), EventClass)
    End Function

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("CheckMode", CheckMode)
        info.AddValue("Blocked", Blocked)
        info.AddValue("CommandCounter", CommandCounter)
        info.AddValue("CommandList", CommandList)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")
        CheckMode = info.GetInt32("CheckMode")
        Blocked = info.GetBoolean("Blocked")
        CommandCounter = info.GetInt32("CommandCounter")
        CommandList = CType(info.GetValue("CommandList", CommandList.GetType), CommandClass())
    End Sub

    ''' <summary>
    ''' An empty event (no command lines, CheckMode 0, not blocked). 0 also names it.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Name = ""
        CheckMode = 0
        Blocked = False
        CommandCounter = -1
        CommandList(0) = New CommandClass(0)
        If hardcoded = 0 Then
            Name = "New Event"
        End If
    End Sub
End Class
