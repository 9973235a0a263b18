Public Structure CanProduceItemResult
    Dim result As Boolean      ' if TRUE show dialog and produce otherwise return to caller
    Dim estimated As Integer   ' estimates production time labor
    Dim refusal As String      ' reason why an item can not yet be produced
End Structure

''' <summary>
''' A structure, so assigning it (as into BattleUnit.UCanRetreat) copies the values rather than
''' sharing them.
''' </summary>
Public Structure Coordinate
    Dim x As Integer
    Dim y As Integer
    Dim onmap As Boolean
    Dim penalty As Integer
    Dim data1 As Integer    ' access for additional info i.e. index in a list with paths
End Structure
''' <summary>
''' Value type: changes made to a copy held in a local variable do not reach the stored element.
''' </summary>
Public Structure Individual
    Dim IUnr As Integer                     ' link to unit struct
    Dim IUlistNr As Integer                 ' index in list of units
    Dim ISFNr As Integer                    ' Link to SF type (softwarefeaturetype)
    Dim IRdn As Integer                     ' Razor degradation counter
    Dim IMor As Integer                     ' Morale counter
    Dim IXp As Integer                      ' Experience counter
    Dim IEntrench As Integer                ' Entrenchment counter
    Dim ILastAttacked As Integer            ' Facing vehicle
    Dim ILastHit As Integer                 ' Last hit: used for combat-effect M1) 
    Dim ILastAttackDone As Integer          ' Last succesfull attack done
    Dim IBreakTrough As Integer             ' Used to store the breaktrough result temporary
    Dim IInitThrow As Integer               ' Initthrow of first round
    Dim IRetreat As Integer                 ' Indicates if unit is retreating
    Dim IRetreatMode As Integer             ' can be retreat,panic or rout
    Dim IRetreated As Integer               ' Indicates if unit has retreated (for defenders: if unit has been displaced)
    Dim IParadropper As Boolean             ' Indicates if a unit actually paradropped
    Dim IKilled As Integer                  ' Last killed
    Dim IAttacker As Integer                ' used to store the attacking units index in a defender record.
    Dim AttackCount As Integer              ' used to store the number of attacks..used to increase xp.
    Dim AttackedCount As Integer            ' Number of attacks this unit has been engaged in during current combat.
    Dim ISuccesfullAttack As Integer        ' number of succefull attacks/succesfull defences
    Dim IDammageDone As Integer             ' total amount of enemy Hits in a battle
    Dim IDisruption As Integer              ' Disruption by friendly Hits
    Dim IBattleRounds As Integer            ' Total units in combat
    Dim ICounterAttacks As Integer          ' number of counterattacks
    Dim ILastTargeted As Integer            ' indicates that an attack was taking against an empty hex.
    Dim INoRetreat As Boolean
    Dim ICapitulate As Boolean
    Dim IAA As Integer                      ' How often fired as Anti-Air
    ' ADDITIONAL ATTRIBUTES TO SUPPORT STAFF-FUNCTIONALITY ---------------------------------------
    Dim ISFType As Integer                  ' Possible values 1=UnitDead, 2=Unitretreated, 3=UnitDamaged, 4=Unitdisrupted. These values are used by
    ' procedure "BattleSFStehen" to find out whether a particular SF will be used
    ' to mitigate a battle-effect or not.
End Structure
Public Structure BattleUnit
    Dim Uattacker As Integer              ' enemy attacker
    Dim UCanRetreat As Coordinate         ' enemy can be retreated to
    Dim UNr As Integer                    ' Unit idnr
    Dim URetreat As Integer               ' enemy retreating ?
    Dim URetreatMode As Integer           ' Modus of retreat-movement (i.e. retreat, rout, panic)?
    Dim UApMoveCost As Integer            ' Ap required to move (unit leave, enter hex, void zoc)
    Dim UMaxApToSpend As Integer          ' Max. Ap that can be spend on movement ( (orig. max ap * 1.0 - 1.25)
    Dim UApSpend As Integer               ' Keeps track of the ap actually spend
    Dim UParticipated As Integer          ' enemy hit by file or units hit?
    Dim UDead As Integer                  ' number of units killed in this battle
    Dim UDefIntercept As Boolean          ' Indicates if an enemy defended a attack on another enemy.
    Dim UPanicked As Boolean              ' indicates if enemy has panicked
    Dim UParadropper As Boolean
    ' ADDITIONAL ATTRIBUTES TO SUPPORT STAFF-FUNCTIONALITY
    Dim UStaffMod As Single               ' Used to modify staff number when soft is working/available
    Dim UStaffXpMod As Single             ' Used to modify the bonus staff number when staff's that give bonus xp are working/available
    Dim UShatter As Boolean
    Dim UAA As Integer                    ' Anti-Air Capabilities: if 0 then not able to fire as anti-air
End Structure
''' <summary>
''' Holds the commands a window hands back to its caller in two parallel arrays indexed 0..Counter.
''' Counter + 1 is the number queued.
''' </summary>
Public Class WindowReturnClass

    Public Counter As Integer
    Public CommandType() As Integer
    Public CommandData() As Integer
    Public Flag As Boolean
    Public Overlay As Boolean

    Public Sub New()
        ' -1 means nothing is queued, so the first AddCommand writes index 0. Both arrays stay
        ' Nothing until then, so check Counter before reading them.
        Counter = -1
    End Sub

    ''' <summary>
    ''' Grows both arrays by one on every call so type and data stay at the same index. For example,
    ''' after three calls Counter = 2 and each array has three elements.
    ''' </summary>
    Public Sub AddCommand(ByVal type As Integer, ByVal data As Integer)
        Counter += 1
        ' Preserve keeps earlier entries; without it each call would wipe the queue.
        ReDim Preserve CommandType(Counter)
        ReDim Preserve CommandData(Counter)
        CommandType(Counter) = type
        CommandData(Counter) = data
    End Sub

    Public Sub SetFlag(ByVal t As Boolean)
        Flag = t
    End Sub

    Public Sub SetOverlay(ByVal t As Boolean)
        Overlay = t
    End Sub

End Class
Public Structure RoleSFResult
    Dim rolenr As Integer
    Dim sftypenr As Integer
    Dim itemtypenr As Integer
End Structure
