''' <summary>
''' One unit (a stack of SFs under one name). SFList holds SFObj numbers 0 to SFCount and
''' PassengerList holds unit numbers 0 to PassengerCounter (-1 = none). X = -1 means the unit is
''' not on the map (a template, PreDef > -1, or a passenger aboard OnBoard).
''' AIPlanRef, LastAP and LastMove are run-time only and are not saved.
''' </summary>
<Serializable()> Public Class UnitClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public X As Integer
    Public Y As Integer
    Public Regime As Integer '-1 = none
    Public PreDef As Integer '-1 = live unit, otherwise template number for events
    Public IsHQ As Boolean
    Public HQ As Integer 'unit number of its HQ, -1 = none
    Public Red As Integer 'HQ colour, drawn as a stripe on its units' counters
    Public Green As Integer
    Public Blue As Integer

    Public SFCount As Integer
    Public SFList(0) As Integer
    Public OnBoard As Integer 'carrier unit number, -1 = not aboard
    Public PassengerCounter As Integer
    Public PassengerList(0) As Integer

    Public Supply As Integer
    Public Reserve As Integer
    Public SupplyConsume As Integer 'percent
    Public SupplyIn As Integer
    Public SupplyInReq As Integer
    Public SupplyOut As Integer
    Public SupplyReq As Integer
    Public SupplyLost As Integer
    Public LastSupplyPercent As Integer '-1 = not known

    Public LandCap As Integer
    Public NavyCap As Integer
    Public AirCap As Integer
    Public LandStart As Integer
    Public NavyStart As Integer
    Public AirStart As Integer

    Public SetAPToZero As Integer '1 = SFs get no AP next turn
    Public FreeCombatX As Integer '-1 = none
    Public FreeCombatY As Integer
    Public StartIntercept As Integer

    'standing orders
    Public SODefendPercent As Integer
    Public SOSupReqPercent As Integer
    Public SOInterceptRdnStop As Integer
    Public SODoAS As Boolean

    Public AIUnitGoal As Integer
    Public AIPlanRef As AIClass.PlanClass 'not saved
    Public TempOldNr As Integer

    'cache of CanUnitMove/CanUnitMove2, not saved
    Public LastAP As Integer
    Public LastMove As Boolean

    ''' <summary>
    ''' hardcoded 0 gives an empty unit off the map (X = Y = -1) with no regime, HQ or carrier,
    ''' default standing orders (50/100/100) and a random HQ stripe colour.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        SFCount = -1
        PassengerCounter = -1
        LastAP = -1
        If hardcoded = 0 Then
            Name = ""
            X = -1
            Y = -1
            Regime = -1
            PreDef = -1
            HQ = -1
            OnBoard = -1
            IsHQ = False
            Red = 60 + CInt(Int(Rnd() * 196))
            Green = 60 + CInt(Int(Rnd() * 196))
            Blue = 60 + CInt(Int(Rnd() * 196))
            SupplyConsume = 100
            LastSupplyPercent = -1
            FreeCombatX = -1
            FreeCombatY = -1
            SODefendPercent = 50
            SOSupReqPercent = 100
            SOInterceptRdnStop = 100
            StartIntercept = 100
            SODoAS = True
            TempOldNr = -1
        End If
    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Regime", Regime)
        info.AddValue("PreDef", PreDef)
        info.AddValue("IsHQ", IsHQ)
        info.AddValue("HQ", HQ)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("SFCount", SFCount)
        info.AddValue("SFList", SFList)
        info.AddValue("OnBoard", OnBoard)
        info.AddValue("PassengerCounter", PassengerCounter)
        info.AddValue("PassengerList", PassengerList)
        info.AddValue("Supply", Supply)
        info.AddValue("Reserve", Reserve)
        info.AddValue("SupplyConsume", SupplyConsume)
        info.AddValue("SupplyIn", SupplyIn)
        info.AddValue("SupplyInReq", SupplyInReq)
        info.AddValue("SupplyOut", SupplyOut)
        info.AddValue("SupplyReq", SupplyReq)
        info.AddValue("SupplyLost", SupplyLost)
        info.AddValue("LastSupplyPercent", LastSupplyPercent)
        info.AddValue("LandCap", LandCap)
        info.AddValue("NavyCap", NavyCap)
        info.AddValue("AirCap", AirCap)
        info.AddValue("LandStart", LandStart)
        info.AddValue("NavyStart", NavyStart)
        info.AddValue("AirStart", AirStart)
        info.AddValue("SetAPToZero", SetAPToZero)
        info.AddValue("FreeCombatX", FreeCombatX)
        info.AddValue("FreeCombatY", FreeCombatY)
        info.AddValue("StartIntercept", StartIntercept)
        info.AddValue("SODefendPercent", SODefendPercent)
        info.AddValue("SOSupReqPercent", SOSupReqPercent)
        info.AddValue("SOInterceptRdnStop", SOInterceptRdnStop)
        info.AddValue("SODoAS", SODoAS)
        info.AddValue("AIUnitGoal", AIUnitGoal)
        info.AddValue("TempOldNr", TempOldNr)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Regime = info.GetInt32("Regime")
        PreDef = info.GetInt32("PreDef")
        IsHQ = info.GetBoolean("IsHQ")
        HQ = info.GetInt32("HQ")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        SFCount = info.GetInt32("SFCount")
        SFList = CType(info.GetValue("SFList", GetType(Integer())), Integer())
        OnBoard = info.GetInt32("OnBoard")
        PassengerCounter = info.GetInt32("PassengerCounter")
        PassengerList = CType(info.GetValue("PassengerList", GetType(Integer())), Integer())
        Supply = info.GetInt32("Supply")
        Reserve = info.GetInt32("Reserve")
        SupplyConsume = info.GetInt32("SupplyConsume")
        SupplyIn = info.GetInt32("SupplyIn")
        SupplyInReq = info.GetInt32("SupplyInReq")
        SupplyOut = info.GetInt32("SupplyOut")
        SupplyReq = info.GetInt32("SupplyReq")
        SupplyLost = info.GetInt32("SupplyLost")
        LastSupplyPercent = info.GetInt32("LastSupplyPercent")
        LandCap = info.GetInt32("LandCap")
        NavyCap = info.GetInt32("NavyCap")
        AirCap = info.GetInt32("AirCap")
        LandStart = info.GetInt32("LandStart")
        NavyStart = info.GetInt32("NavyStart")
        AirStart = info.GetInt32("AirStart")
        SetAPToZero = info.GetInt32("SetAPToZero")
        FreeCombatX = info.GetInt32("FreeCombatX")
        FreeCombatY = info.GetInt32("FreeCombatY")
        StartIntercept = info.GetInt32("StartIntercept")
        SODefendPercent = info.GetInt32("SODefendPercent")
        SOSupReqPercent = info.GetInt32("SOSupReqPercent")
        SOInterceptRdnStop = info.GetInt32("SOInterceptRdnStop")
        SODoAS = info.GetBoolean("SODoAS")
        AIUnitGoal = info.GetInt32("AIUnitGoal")
        TempOldNr = info.GetInt32("TempOldNr")
        ' The move cache starts empty so it is rebuilt on first use.
        LastAP = -1
        LastMove = False
        AIPlanRef = Nothing
    End Sub

    ''' <summary>
    ''' Appends SFObj number sfnr to the unit's SF list (last place, which AddTroops callers rely on).
    ''' </summary>
    Public Sub AddSF(ByVal sfnr As Integer)
        SFCount = SFCount + 1
        ReDim Preserve SFList(SFCount)
        SFList(SFCount) = sfnr
    End Sub

    ''' <summary>
    ''' Takes SFObj number sfnr (not a list index) out of the SF list, keeping the order of the rest.
    ''' The SF object itself is left alone. Unknown numbers are ignored.
    ''' </summary>
    Public Sub RemoveSF(ByVal sfnr As Integer)
        RemoveValue(SFList, SFCount, sfnr)
    End Sub

    ''' <summary>
    ''' Adds unit number unr to the units carried. The caller sets the passenger's OnBoard and X/Y.
    ''' </summary>
    Public Sub AddPassegner(ByVal unr As Integer)
        PassengerCounter = PassengerCounter + 1
        ReDim Preserve PassengerList(PassengerCounter)
        PassengerList(PassengerCounter) = unr
    End Sub

    ''' <summary>
    ''' Takes unit number unr (not a list index) off the passenger list.
    ''' </summary>
    Public Sub RemovePassenger(ByVal unr As Integer)
        RemoveValue(PassengerList, PassengerCounter, unr)
    End Sub

    Private Shared Sub RemoveValue(ByRef list() As Integer, ByRef counter As Integer, ByVal value As Integer)
        Dim i, nr As Integer
        nr = -1
        For i = 0 To counter
            If list(i) = value Then
                nr = i
                Exit For
            End If
        Next
        If nr = -1 Then Exit Sub
        For i = nr To counter - 1
            list(i) = list(i + 1)
        Next
        ' The array keeps its size: DataClass.ChangeUnitNr goes on reading PassengerList up to the
        ' old counter after a removal, so the slots must stay valid.
        counter = counter - 1
    End Sub

    ''' <summary>
    ''' A unit holds no bitmaps, so there is nothing to release or load.
    ''' </summary>
    Public Sub Kill()
        AIPlanRef = Nothing
    End Sub

    Public Sub LoadSprites()
    End Sub

End Class
