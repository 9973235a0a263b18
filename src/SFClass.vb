' Holds eleven integer stats for one entry and saves them through custom serialization, under keys
' named after each field. OffMod and DefMod are read back only when the global game data version
' is 110 or higher. That version must therefore already be set when deserialization runs, and data
' below it gets zero for both.
Option Strict On

Imports System.Runtime.Serialization

<Serializable()> Public Class SFClass
    Implements ISerializable

    Public Type As Integer
    Public Qty As Integer
    Public Ap As Integer
    Public Rdn As Integer
    Public Xp As Integer
    Public People As Integer
    Public CurrentEntrench As Integer
    Public Mor As Integer
    Public EP As Integer
    Public OffMod As Integer
    Public DefMod As Integer

    ''' <summary>
    ''' Returns a copy of this entry with every field.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As SFClass
        'all fields are value types, so a member-wise copy includes every field
        Return CType(Me.MemberwiseClone(), SFClass)
    End Function
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Type", Type)
        info.AddValue("Qty", Qty)
        info.AddValue("Ap", Ap)
        info.AddValue("Rdn", Rdn)
        info.AddValue("Xp", Xp)
        info.AddValue("People", People)
        info.AddValue("CurrentEntrench", CurrentEntrench)
        info.AddValue("Mor", Mor)
        info.AddValue("EP", EP)

        info.AddValue("OffMod", OffMod)
        info.AddValue("DefMod", DefMod)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Type = info.GetInt32("Type")
        Qty = info.GetInt32("Qty")
        Ap = info.GetInt32("Ap")
        Rdn = info.GetInt32("Rdn")
        Xp = info.GetInt32("Xp")
        People = info.GetInt32("People")
        CurrentEntrench = info.GetInt32("CurrentEntrench")
        Mor = info.GetInt32("Mor")
        EP = info.GetInt32("EP")

        ' From version 110 up, both modifiers are read from the stream; below that, the keys are
        ' never looked up and both stay zero.
        If DrawMod.TGame.Data.Version >= 110 Then
            OffMod = info.GetInt32("OffMod")
            DefMod = info.GetInt32("DefMod")
        Else
            OffMod = 0
            DefMod = 0
        End If
    End Sub

    ''' <summary>
    ''' Only 0 sets Type to -1; any other value leaves every field at 0.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        If hardcoded = 0 Then
            Type = -1
        End If
    End Sub
    ''' <summary>
    ''' Empty, like LoadSprites below, so calling either changes nothing for this class.
    ''' </summary>
    Public Sub Kill()
    End Sub

    Public Sub LoadSprites()
    End Sub
End Class
