Public Class DC2AIClass
    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub
    Public Sub AddLog(ByVal p1 As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub AppendLog(ByVal p1 As String, ByVal p2 As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub ClearLog()
        Throw New NotImplementedException()
    End Sub
    Public combatMatrix As Single(,)
    Public game As GameClass
    Public Function GetAIRolePercent(ByVal p1 As Integer, ByVal p2 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Sub MakeCombatMatrix(ByVal p1 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub Screenshot(ByVal p1 As String, ByVal p2 As Integer(,), ByVal p3 As Boolean, ByVal p4 As Integer, ByVal p5 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public SE1_USEFLAK As Boolean
    Public se1ai As Shadow_Strategic_AI
    Public Sub SetTempUnitCategories()
        Throw New NotImplementedException()
    End Sub
    Public Sub SetTempUnitPowerAndVarDefensiveMod()
        Throw New NotImplementedException()
    End Sub
    Public VAR_DEBUG_ON As Boolean
    Public Sub WriteLog(ByVal p1 As String)
        Throw New NotImplementedException()
    End Sub
End Class
