Public Class CombatClass
    ''' <summary>The player's Attack: the units of the regime on turn next to hex (x, y) attack it. Returns the report shown to the player.</summary>
    Public Shared Function AttackHex(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Sub New(ByVal p1 As GameClass, ByVal p2 As Boolean)
    End Sub
    Public Sub AddBiggy(ByVal p1 As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub AddReport(ByVal p1 As Integer, ByVal p2 As String, ByVal p3 As String, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub AddXp(ByVal p1 As Integer, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public AttackerRegime As Integer
    Public BattleEnded As Integer
    Public CombatRound As Integer
    Public CombatType As Integer
    Public CombatType2 As Integer
    Public ConcentricBonus As Single
    Public DefenderRegime As Integer
    Public Sub DoBattle()
        Throw New NotImplementedException()
    End Sub
    Public dontUseSfx As Boolean
    Public Sub EndBattle()
        Throw New NotImplementedException()
    End Sub
    Public Function FindISlot(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public game As GameClass
    Public ICounter As Integer
    Public IList As CombatIndividualClass()
    Public Sub Init(ByVal p1 As Coordinate, ByVal p2 As Integer, ByVal p3 As UnitList, ByVal p4 As Integer, ByVal p5 As Boolean, ByVal p6 As Boolean, ByVal p7 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public previewMode As Boolean
    Public TargetX As Integer
    Public TargetY As Integer
    Public UCounter As Integer
    Public UList As CombatUnitClass()
End Class

Public Class CombatIndividualClass
    Public AttackCount As Integer
    Public IAttacker As Integer
    Public IBreakTrough As Integer
    Public ICapitulate As Boolean
    Public IEntrench As Integer
    Public IID As Integer
    Public IKilled As Integer
    Public ILisAmmoMod As Single
    Public ILisFuelMod As Single
    Public IMor As Integer
    Public IRdn As Integer
    Public IRetreat As Integer
    Public IRetreated As Integer
    Public ISFNr As Integer
    Public ISFType As Integer
    Public IUlistNr As Integer
    Public IunitFeat As SimpleList
    Public IunitFeatDeadRound As Integer
    Public IunitFeatStart As Integer
    Public IUnr As Integer
    Public IXp As Integer
    Public TotalCounterAttackCount As Integer
End Class

Public Class CombatUnitClass
    Public Uattacker As Integer
    Public UCanRetreat As Coordinate
    Public UDead As Integer
    Public UhqPow As Integer
    Public UNr As Integer
    Public URetreat As Integer
    Public Utemp1 As Integer
    Public Utemp2 As Integer
    Public Utemp3 As Integer
End Class

Public Class UnitList
    Public Sub New()
    End Sub
    Public Sub add(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer)
        Throw New NotImplementedException()
    End Sub
End Class
