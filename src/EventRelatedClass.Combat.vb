Partial Public Class EventRelatedClass
    Public Sub AddLeaderTempLog(ByVal p1 As Integer, ByVal p2 As String)
        Throw New NotImplementedException()
    End Sub
    Public Function CheckHardcoded_SkillRoll(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Boolean, ByVal p4 As Integer, ByVal p5 As Boolean, ByVal p6 As Boolean, ByVal p7 As Boolean, ByVal p8 As Boolean, ByVal p9 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function CheckHexName(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Sub Helper_AddDetailedReport(ByVal p1 As DetailType, ByVal p2 As Integer, ByVal p3 As String, ByVal p4 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub Helper_AddDetailedReportPlusData(ByVal p1 As DetailType, ByVal p2 As Integer, ByVal p3 As String, ByVal p4 As Integer, ByVal p5 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub Helper_AddMessageToUpcomingOrCurrentUDS(ByVal p1 As Integer, ByVal p2 As String, ByVal p3 As String, ByVal p4 As Integer, ByVal p5 As DetailType)
        Throw New NotImplementedException()
    End Sub
    Public Function Helper_AirEnabled() As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetCharacterId(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetCharacterJobTitle(ByVal p1 As Integer, ByVal p2 As Boolean, ByVal p3 As Boolean) As String
        Throw New NotImplementedException()
    End Function
    Public Function Helper_ModifyXPGain(ByVal p1 As Integer, ByVal p2 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Sub Helper_RemoveAllTraceOfLeader(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub Helper_RemoveExcessUnitFeats(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub HelperResetAdvisorFor(ByVal p1 As Integer, ByVal p2 As Boolean, ByVal p3 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ZoneEconomy_ExposureEffects(ByVal p1 As HelperEconomyData, ByVal p2 As String, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer)
        Throw New NotImplementedException()
    End Sub
End Class

Public Enum DetailType
    CharacterDeath
    CharacterNews
    Combat
    Nuke
End Enum
