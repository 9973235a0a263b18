' Holds the attributes a historical unit can have, and can be saved and restored through custom
' ISerializable logic and copied for reuse by other units. GetObjectData writes every field under
' a string key, and the protected constructor reads the same keys back in the same way. Clone
' gives a copy whose Ceiling array is separate from the original's, so changes to one unit's
' ceilings do not affect another.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class HistoricalUnitClass
    Implements ISerializable

    'This class holds all of the features that a historical unit can have.

    Public Name As String
    Public IsHQ As Integer = -1 '0 = superior HQ, 1 = Subordinate.  Otherwise, not.
    Public MaxSplit As Integer
    Public CanReceiveProd As Boolean 'if yes, a unit with sufficient production will be converted into this type at start of production phase.
    Public ReceivePeopleGroupProd As Integer = -1
    Public OnlyPeople As Integer = -1 'if 1, unit never gets a corresponding unit landgroup
    ''' <summary>
    ''' Declared with upper bound 99, so it holds 100 elements (indices 0 to 99).
    ''' </summary>
    Public Ceiling(99) As Integer
    Public PPCost As Integer
    Public Regime As Integer
    Public FixedHQ As Integer = -1
    Public FillGreen, FillRed, FillBlue As Integer
    Public PenGreen As Integer = 255
    Public PenRed As Integer = 255
    Public PenBlue As Integer = 255
    Public GroupNumber As Integer = -1
    Public SupplyMoveType As Integer = -1

    ''' <summary>
    ''' Each key written here must match the key read in the protected constructor, because a
    ''' missing name makes the SerializationInfo getters throw a SerializationException.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("IsHQ", IsHQ)
        info.AddValue("MaxSplit", MaxSplit)
        info.AddValue("CanReceiveProd", CanReceiveProd)
        info.AddValue("ReceivePeopleGroupProd", ReceivePeopleGroupProd)
        info.AddValue("OnlyPeople", OnlyPeople)
        info.AddValue("Ceiling", Ceiling)
        info.AddValue("PPCost", PPCost)
        info.AddValue("Regime", Regime)
        info.AddValue("FixedHQ", FixedHQ)
        info.AddValue("FillGreen", FillGreen)
        info.AddValue("FillRed", FillRed)
        info.AddValue("FillBlue", FillBlue)
        info.AddValue("PenGreen", PenGreen)
        info.AddValue("PenRed", PenRed)
        info.AddValue("PenBlue", PenBlue)
        info.AddValue("GroupNumber", GroupNumber)
        info.AddValue("SupplyMoveType", SupplyMoveType)
    End Sub 'GetObjectData

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        IsHQ = info.GetInt32("IsHQ")
        MaxSplit = info.GetInt32("MaxSplit")
        CanReceiveProd = info.GetBoolean("CanReceiveProd")
        ReceivePeopleGroupProd = info.GetInt32("ReceivePeopleGroupProd")
        OnlyPeople = info.GetInt32("OnlyPeople")
        ' Field initializers run before this constructor body, so Ceiling is already a 100-element
        ' Integer array here and its GetType() gives the Integer() type to request.
        Ceiling = info.GetValue("Ceiling", Ceiling.GetType())
        PPCost = info.GetInt32("PPCost")
        Regime = info.GetInt32("Regime")
        FixedHQ = info.GetInt32("FixedHQ")
        FillGreen = info.GetInt32("FillGreen")
        FillRed = info.GetInt32("FillRed")
        FillBlue = info.GetInt32("FillBlue")
        PenGreen = info.GetInt32("PenGreen")
        PenRed = info.GetInt32("PenRed")
        PenBlue = info.GetInt32("PenBlue")
        GroupNumber = info.GetInt32("GroupNumber")
        SupplyMoveType = info.GetInt32("SupplyMoveType")
    End Sub 'New


    ''' <summary>
    ''' Fields not set here keep their initializer values: -1 for the flag and index fields and 255
    ''' for the pen colours.
    ''' </summary>
    Public Sub New()
        Name = "Empty Historical"
    End Sub

    Public Function Clone() As HistoricalUnitClass
        'Clone function, so that data can be copied and used for different units' histories.
        Dim SimilarUnit As HistoricalUnitClass

        ' MemberwiseClone copies fields shallowly, so both objects would share one Ceiling array
        ' until it is replaced below.
        SimilarUnit = CType(Me.MemberwiseClone(), HistoricalUnitClass)
        If Ceiling IsNot Nothing Then
            SimilarUnit.Ceiling = CType(Ceiling.Clone(), Integer())
        End If


        Return SimilarUnit
    End Function

End Class
