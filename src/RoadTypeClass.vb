' Describes one road type: a name, six sprite files with the bitmap IDs that BitmapStore returns
' for them, a 100-slot move cost overrule table, an EP cost and a thickness. Custom serialization
' saves everything except the IDs. After loading, a caller must run LoadSprites to fill
' BasicSpriteID, and Kill later releases those same IDs.
Option Strict On

Imports System.Runtime.Serialization

<Serializable()> Public Class RoadTypeClass
    Implements ISerializable

    Public Name As String
    Public BasicSpriteFileName() As String = New String(5) {}
    ''' <summary>
    ''' Filled only by LoadSprites or ReplaceBasicSprite and never serialized, so it holds zeros
    ''' right after deserialization.
    ''' </summary>
    Public BasicSpriteID() As Integer = New Integer(5) {}

    Public MoveCostOverrule() As Integer = New Integer(99) {}
    Public EPCost As Integer
    Public Thickness As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("MoveCostOverrule", MoveCostOverrule)
        info.AddValue("EPCost", EPCost)
        info.AddValue("Thickness", Thickness)

    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New()
        Name = info.GetString("Name")
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())

        MoveCostOverrule = CType(info.GetValue("MoveCostOverrule", MoveCostOverrule.GetType), Integer())
        ' Resizes the array to indexes 0 to 99 whatever length was stored, padding a shorter saved
        ' array with zeros, so index lookups up to 99 stay in range.
        ReDim Preserve MoveCostOverrule(99)
        EPCost = info.GetInt32("EPCost")
        ' If the data has no Thickness entry, GetInt32 throws and the road gets thickness 1.
        Try
            Thickness = info.GetInt32("Thickness")
        Catch ex As Exception
            Thickness = 1
        End Try
    End Sub

    Public Sub New(ByVal hardcoded As Integer)
        ' Only 0 fills in the default road; any other value leaves Name and the file names Nothing
        ' and EPCost 0.
        If hardcoded = 0 Then
            Name = "Default Road"
            BasicSpriteFileName(0) = "default/road/road 1.png"
            BasicSpriteFileName(1) = "default/road/road 2.png"
            BasicSpriteFileName(2) = "default/road/road 3.png"
            BasicSpriteFileName(3) = "default/road/road 4.png"
            BasicSpriteFileName(4) = "default/road/road 5.png"
            BasicSpriteFileName(5) = "default/road/road 6.png"

            EPCost = -1
        End If
    End Sub

    Public Sub Kill()
        Dim i As Integer
        For i = 0 To 5
            BitmapStore.RemoveBitmapNr(BasicSpriteID(i))
        Next
    End Sub

    Public Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)
        BasicSpriteFileName(nr) = filename
        ' ReloadFile receives the current ID and the new file, and the ID it returns replaces the
        ' stored one; nr must be 0 to 5.
        BasicSpriteID(nr) = BitmapStore.ReloadFile(BasicSpriteID(nr), filename)
    End Sub

    Public Sub LoadSprites()
        Dim i As Integer
        For i = 0 To 5
            BasicSpriteID(i) = BitmapStore.AddFile(BasicSpriteFileName(i), False)
        Next
    End Sub
End Class
