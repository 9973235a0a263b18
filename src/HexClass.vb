''' <summary>
''' One map hex. The per-regime arrays (ReconPts to PowerPointsLost) have one entry per regime,
''' 0 to RegimeCounter; DataClass.AddRegime/RemoveRegime keep them in step through addnewregime and
''' removeregime. UnitList holds the numbers of the units standing in the hex, 0 to UnitCounter
''' (-1 = no units). Side arrays (RoadType, RiverType, Bridge) are indexed by hex side 0 to 5.
''' </summary>
<Serializable()> Public Class HexClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public LandscapeType As Integer
    Public SpriteNr As Integer
    Public Regime As Integer 'owner, -1 = nobody
    Public Location As Integer 'LocObj number, -1 = none
    Public VP As Integer

    Public RoadType(5) As Integer 'per side, -1 = none
    Public RiverType(5) As Integer 'per side, -1 = none
    Public Bridge(5) As Boolean 'per side

    Public AreaCode(9) As Integer 'area slots 0-9

    Public LabelText1 As String
    Public LabelText2 As String
    Public LabelType1 As Integer '1-5 small text, 6-10 one big letter (colour by number)
    Public LabelType2 As Integer

    Public UnitCounter As Integer 'last index of UnitList, -1 = empty
    Public UnitList(0) As Integer

    'per regime (index = regime number)
    Public ReconPts() As Integer
    Public ZOCPts() As Integer
    Public SeeNow() As Integer '1 = seen this turn
    Public LastLT() As Integer 'landscape last seen, -1 = never seen
    Public LastSpr() As Integer 'sprite last seen, -1 = never seen
    Public LastReg() As Integer 'owner last seen, -1 = never seen / nobody
    Public DammagePerRegime() As Integer 'raid damage done here by each regime
    Public SupplyKilled() As Integer
    Public SupplyLost() As Integer
    Public PowerPointsKilled() As Integer
    Public PowerPointsLost() As Integer

    Public MaxRecon As Integer
    Public APPenalty As Integer
    Public DammageToInfra As Integer
    Public DammageVisible As Integer

    ''' <summary>
    ''' regimecounter is the last regime number (Data.RegimeCounter), so every per-regime array gets
    ''' regimecounter + 1 entries. hardcoded 0 makes an empty, unowned hex of landscape 0.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regimecounter As Integer)
        Dim i As Integer
        ReDim ReconPts(regimecounter)
        ReDim ZOCPts(regimecounter)
        ReDim SeeNow(regimecounter)
        ReDim LastLT(regimecounter)
        ReDim LastSpr(regimecounter)
        ReDim LastReg(regimecounter)
        ReDim DammagePerRegime(regimecounter)
        ReDim SupplyKilled(regimecounter)
        ReDim SupplyLost(regimecounter)
        ReDim PowerPointsKilled(regimecounter)
        ReDim PowerPointsLost(regimecounter)
        UnitCounter = -1
        If hardcoded = 0 Then
            Name = ""
            LabelText1 = ""
            LabelText2 = ""
            LandscapeType = 0
            SpriteNr = 0
            Regime = -1
            Location = -1
            For i = 0 To 5
                RoadType(i) = -1
                RiverType(i) = -1
                Bridge(i) = False
            Next
            For i = 0 To regimecounter
                LastLT(i) = -1
                LastSpr(i) = -1
                LastReg(i) = -1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Deep copy: every field is a value, a string or an array of values, so copying the arrays is
    ''' enough.
    ''' </summary>
    Public Function Clone() As HexClass
        Dim h As HexClass = CType(Me.MemberwiseClone(), HexClass)
        h.RoadType = CType(RoadType.Clone(), Integer())
        h.RiverType = CType(RiverType.Clone(), Integer())
        h.Bridge = CType(Bridge.Clone(), Boolean())
        h.AreaCode = CType(AreaCode.Clone(), Integer())
        h.UnitList = CType(UnitList.Clone(), Integer())
        h.ReconPts = CType(ReconPts.Clone(), Integer())
        h.ZOCPts = CType(ZOCPts.Clone(), Integer())
        h.SeeNow = CType(SeeNow.Clone(), Integer())
        h.LastLT = CType(LastLT.Clone(), Integer())
        h.LastSpr = CType(LastSpr.Clone(), Integer())
        h.LastReg = CType(LastReg.Clone(), Integer())
        h.DammagePerRegime = CType(DammagePerRegime.Clone(), Integer())
        h.SupplyKilled = CType(SupplyKilled.Clone(), Integer())
        h.SupplyLost = CType(SupplyLost.Clone(), Integer())
        h.PowerPointsKilled = CType(PowerPointsKilled.Clone(), Integer())
        h.PowerPointsLost = CType(PowerPointsLost.Clone(), Integer())
        Return h
    End Function

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("LandscapeType", LandscapeType)
        info.AddValue("SpriteNr", SpriteNr)
        info.AddValue("Regime", Regime)
        info.AddValue("Location", Location)
        info.AddValue("VP", VP)
        info.AddValue("RoadType", RoadType)
        info.AddValue("RiverType", RiverType)
        info.AddValue("Bridge", Bridge)
        info.AddValue("AreaCode", AreaCode)
        info.AddValue("LabelText1", LabelText1)
        info.AddValue("LabelText2", LabelText2)
        info.AddValue("LabelType1", LabelType1)
        info.AddValue("LabelType2", LabelType2)
        info.AddValue("UnitCounter", UnitCounter)
        info.AddValue("UnitList", UnitList)
        info.AddValue("ReconPts", ReconPts)
        info.AddValue("ZOCPts", ZOCPts)
        info.AddValue("SeeNow", SeeNow)
        info.AddValue("LastLT", LastLT)
        info.AddValue("LastSpr", LastSpr)
        info.AddValue("LastReg", LastReg)
        info.AddValue("DammagePerRegime", DammagePerRegime)
        info.AddValue("SupplyKilled", SupplyKilled)
        info.AddValue("SupplyLost", SupplyLost)
        info.AddValue("PowerPointsKilled", PowerPointsKilled)
        info.AddValue("PowerPointsLost", PowerPointsLost)
        info.AddValue("MaxRecon", MaxRecon)
        info.AddValue("APPenalty", APPenalty)
        info.AddValue("DammageToInfra", DammageToInfra)
        info.AddValue("DammageVisible", DammageVisible)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")
        LandscapeType = info.GetInt32("LandscapeType")
        SpriteNr = info.GetInt32("SpriteNr")
        Regime = info.GetInt32("Regime")
        Location = info.GetInt32("Location")
        VP = info.GetInt32("VP")
        RoadType = CType(info.GetValue("RoadType", GetType(Integer())), Integer())
        RiverType = CType(info.GetValue("RiverType", GetType(Integer())), Integer())
        Bridge = CType(info.GetValue("Bridge", GetType(Boolean())), Boolean())
        AreaCode = CType(info.GetValue("AreaCode", GetType(Integer())), Integer())
        ReDim Preserve AreaCode(9)
        LabelText1 = info.GetString("LabelText1")
        LabelText2 = info.GetString("LabelText2")
        LabelType1 = info.GetInt32("LabelType1")
        LabelType2 = info.GetInt32("LabelType2")
        UnitCounter = info.GetInt32("UnitCounter")
        UnitList = CType(info.GetValue("UnitList", GetType(Integer())), Integer())
        ReconPts = CType(info.GetValue("ReconPts", GetType(Integer())), Integer())
        ZOCPts = CType(info.GetValue("ZOCPts", GetType(Integer())), Integer())
        SeeNow = CType(info.GetValue("SeeNow", GetType(Integer())), Integer())
        LastLT = CType(info.GetValue("LastLT", GetType(Integer())), Integer())
        LastSpr = CType(info.GetValue("LastSpr", GetType(Integer())), Integer())
        LastReg = CType(info.GetValue("LastReg", GetType(Integer())), Integer())
        DammagePerRegime = CType(info.GetValue("DammagePerRegime", GetType(Integer())), Integer())
        SupplyKilled = CType(info.GetValue("SupplyKilled", GetType(Integer())), Integer())
        SupplyLost = CType(info.GetValue("SupplyLost", GetType(Integer())), Integer())
        PowerPointsKilled = CType(info.GetValue("PowerPointsKilled", GetType(Integer())), Integer())
        PowerPointsLost = CType(info.GetValue("PowerPointsLost", GetType(Integer())), Integer())
        MaxRecon = info.GetInt32("MaxRecon")
        APPenalty = info.GetInt32("APPenalty")
        DammageToInfra = info.GetInt32("DammageToInfra")
        DammageVisible = info.GetInt32("DammageVisible")
    End Sub

    ''' <summary>
    ''' Puts unit unr on top of the hex's list. No check for duplicates.
    ''' </summary>
    Public Sub AddUnitToList(ByVal unr As Integer)
        UnitCounter = UnitCounter + 1
        ReDim Preserve UnitList(UnitCounter)
        UnitList(UnitCounter) = unr
    End Sub

    ''' <summary>
    ''' Takes unit number unr (not a list index) out of the list; the units above it move down one
    ''' place. Nothing happens when unr is not in the hex.
    ''' </summary>
    Public Sub RemoveUnitFromList(ByVal unr As Integer)
        Dim i, nr As Integer
        nr = -1
        For i = 0 To UnitCounter
            If UnitList(i) = unr Then
                nr = i
                Exit For
            End If
        Next
        If nr = -1 Then Exit Sub
        For i = nr To UnitCounter - 1
            UnitList(i) = UnitList(i + 1)
        Next
        UnitCounter = UnitCounter - 1
        If UnitCounter > -1 Then
            ReDim Preserve UnitList(UnitCounter)
        End If
    End Sub

    ''' <summary>
    ''' Adds one entry, 0, for a new last regime to every per-regime array. DataClass.AddRegime then
    ''' sets the new LastLT/LastSpr/LastReg to -1 (never seen).
    ''' </summary>
    Public Sub addnewregime()
        Dim n As Integer = UBound(ReconPts) + 1
        ReDim Preserve ReconPts(n)
        ReDim Preserve ZOCPts(n)
        ReDim Preserve SeeNow(n)
        ReDim Preserve LastLT(n)
        ReDim Preserve LastSpr(n)
        ReDim Preserve LastReg(n)
        ReDim Preserve DammagePerRegime(n)
        ReDim Preserve SupplyKilled(n)
        ReDim Preserve SupplyLost(n)
        ReDim Preserve PowerPointsKilled(n)
        ReDim Preserve PowerPointsLost(n)
    End Sub

    ''' <summary>
    ''' Drops regime nr's entry from every per-regime array; the entries of higher regimes move down
    ''' one place, as the regimes themselves do. LastReg values naming nr become -1 and higher regime
    ''' numbers drop by one. (Regime itself is renumbered by DataClass.ChangeRegimeNr.)
    ''' </summary>
    Public Sub removeregime(ByVal nr As Integer)
        Dim i As Integer
        RemoveEntry(ReconPts, nr)
        RemoveEntry(ZOCPts, nr)
        RemoveEntry(SeeNow, nr)
        RemoveEntry(LastLT, nr)
        RemoveEntry(LastSpr, nr)
        RemoveEntry(LastReg, nr)
        RemoveEntry(DammagePerRegime, nr)
        RemoveEntry(SupplyKilled, nr)
        RemoveEntry(SupplyLost, nr)
        RemoveEntry(PowerPointsKilled, nr)
        RemoveEntry(PowerPointsLost, nr)
        For i = 0 To UBound(LastReg)
            If LastReg(i) = nr Then
                LastReg(i) = -1
            ElseIf LastReg(i) > nr Then
                LastReg(i) = LastReg(i) - 1
            End If
        Next
    End Sub

    Private Shared Sub RemoveEntry(ByRef arr() As Integer, ByVal nr As Integer)
        Dim i As Integer
        Dim last As Integer = UBound(arr)
        If nr < 0 Or nr > last Then Exit Sub
        For i = nr To last - 1
            arr(i) = arr(i + 1)
        Next
        ReDim Preserve arr(last - 1)
    End Sub

End Class
