Imports System
Imports System.Text
Imports System.Runtime.Serialization

''' <summary>
''' Each field sent must be written in GetObjectData and read in the protected constructor under the
''' same key.
''' </summary>
<Serializable()>
Public Class CommandClass
    Implements ISerializable
    'This class is the common way that commands generated from any form are interpreted in the main drawing procedure.
    'It can be serialized/deserialized so that clients/severs can put commands on the wire, in either a text-based string or binary format.
    Public type As Integer 'the type of command
    ''' <summary>
    ''' Bounds are inclusive: 3 by 31 slots, 93 integers.
    ''' </summary>
    Public Data(2, 30) As Integer
    'This variable holds the main data in whatever random format type command needs. Intended to use less memory and be flexible,
    Public DataString As String 'If this is used, I fail.
    'also for flexible use

    ' Serialization function.
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Type", Type)
        info.AddValue("Data", Data)
        info.AddValue("DataString", DataString)
    End Sub 'GetObjectData

    'Constructor needed for deserialization.
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        type = info.GetInt32("Type")
        ' Data.GetType() works here because the field initializer has already allocated the array.
        Data = info.GetValue("Data", Data.GetType())
        DataString = info.GetString("DataString")
    End Sub 'New

    Public Function Clone() As CommandClass
        'Clone function, so that data can be copied and sent to multiple clients/servers.
        Dim cc As CommandClass

        ' MemberwiseClone shares the Data array, so it is copied below; otherwise editing one copy
        ' changes all.
        cc = CType(Me.MemberwiseClone(), CommandClass)
        If Data IsNot Nothing Then
            cc.Data = CType(Data.Clone(), Integer(,))
        End If

        Return cc
    End Function 'Clone

    ''' <summary>
    ''' The argument is ignored.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        type = 0 'basically here so that Form1 can create commandclass without a hall history. stupid.
    End Sub 'New
End Class
