''' <summary>
''' One recorded change of hex X, Y as one regime saw it (RegimeClass.HistoryStep). Steps sharing a
''' StepNr are replayed together. Loss* fields hold the outcome of a fought battle
''' (LossCounter -1 = none) and AttackOtherType/AttackDirection mark a battle hex.
''' </summary>
<Serializable()> Public Class HistoryStepClass
    Implements System.Runtime.Serialization.ISerializable

    Public StepNr As Integer
    Public X As Integer
    Public Y As Integer
    Public Regime As Integer 'regime that made the change
    Public Ownership As Integer 'owner of the hex after the change
    Public Force As Integer
    Public SFType As Integer 'dominant SF type shown, -1 = none
    Public InfoString As String
    Public AttackOtherType As Integer 'attack kind, -1 = no attack
    Public AttackDirection(5) As Integer 'attacking neighbours, per hex side
    Public LossCounter As Integer
    Public LossAttacker(0) As Integer
    Public LossSFType(0) As Integer
    Public LossDEAD(0) As Integer
    Public LossOK(0) As Integer
    Public LossRegimeWin As Integer
    Public LossAttReg As Integer
    Public LossDefReg As Integer

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("StepNr", StepNr)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Regime", Regime)
        info.AddValue("Ownership", Ownership)
        info.AddValue("Force", Force)
        info.AddValue("SFType", SFType)
        info.AddValue("InfoString", InfoString)
        info.AddValue("AttackOtherType", AttackOtherType)
        info.AddValue("AttackDirection", AttackDirection)
        info.AddValue("LossCounter", LossCounter)
        info.AddValue("LossAttacker", LossAttacker)
        info.AddValue("LossSFType", LossSFType)
        info.AddValue("LossDEAD", LossDEAD)
        info.AddValue("LossOK", LossOK)
        info.AddValue("LossRegimeWin", LossRegimeWin)
        info.AddValue("LossAttReg", LossAttReg)
        info.AddValue("LossDefReg", LossDefReg)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        StepNr = info.GetInt32("StepNr")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Regime = info.GetInt32("Regime")
        Ownership = info.GetInt32("Ownership")
        Force = info.GetInt32("Force")
        SFType = info.GetInt32("SFType")
        InfoString = info.GetString("InfoString")
        AttackOtherType = info.GetInt32("AttackOtherType")
        AttackDirection = CType(info.GetValue("AttackDirection", AttackDirection.GetType), Integer())
        LossCounter = info.GetInt32("LossCounter")
        LossAttacker = CType(info.GetValue("LossAttacker", LossAttacker.GetType), Integer())
        LossSFType = CType(info.GetValue("LossSFType", LossSFType.GetType), Integer())
        LossDEAD = CType(info.GetValue("LossDEAD", LossDEAD.GetType), Integer())
        LossOK = CType(info.GetValue("LossOK", LossOK.GetType), Integer())
        LossRegimeWin = info.GetInt32("LossRegimeWin")
        LossAttReg = info.GetInt32("LossAttReg")
        LossDefReg = info.GetInt32("LossDefReg")
    End Sub

    ''' <summary>
    ''' A step with no attack and no losses; the caller fills in the rest. The argument is ignored.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim i As Integer
        Regime = -1
        Ownership = -1
        SFType = -1
        InfoString = ""
        AttackOtherType = -1
        For i = 0 To 5
            AttackDirection(i) = -1
        Next
        LossCounter = -1
        LossRegimeWin = -1
        LossAttReg = -1
        LossDefReg = -1
    End Sub
End Class
