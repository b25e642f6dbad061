Partial Public Class HandyFunctionsclass
    Public Function GetArtPercent(ByVal p1 As Integer, ByVal p2 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetAverageRdn(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetAverageXp(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetBattlegroupTemplate(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetLowestAp(ByVal p1 As Integer, ByVal p2 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetMaxAirRange(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetPower(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Boolean, ByVal p4 As Boolean, ByVal p5 As Boolean, ByVal p6 As Integer, ByVal p7 As Boolean, ByVal p8 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetPowerPtsAbsolute(ByVal p1 As Integer, ByVal p2 As Boolean, ByVal p3 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetSFTypeCombatValueScore(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetSFTypeProdCostScore(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetTopHQ(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetUnitAirRangeInHex(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetUnitWeight(ByVal p1 As Integer, ByVal p2 As Boolean, ByVal p3 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function HasUnitAirSF(ByVal p1 As Integer, ByVal p2 As Boolean, ByVal p3 As Boolean, ByVal p4 As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function HasUnitSFTypeVar(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function IsUnitInHQChain(ByVal p1 As Integer, ByVal p2 As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Sub MakeMovePrediction2(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Boolean, ByVal p9 As Boolean, ByVal p10 As Boolean, ByVal p11 As Boolean, ByVal p12 As Boolean, ByVal p13 As Boolean, ByVal p14 As Boolean, ByVal p15 As Boolean, ByVal p16 As Boolean, ByVal p17 As Boolean, ByVal p18 As Boolean, ByVal p19 As Integer, ByVal p20 As Boolean, ByVal p21 As Boolean, ByVal p22 As Boolean, ByVal p23 As Boolean, ByVal p24 As Integer, ByVal p25 As Integer, ByVal p26 As Integer, ByVal p27 As Integer, ByVal p28 As Integer, ByVal p29 As Integer, ByVal p30 As Integer, ByVal p31 As Integer, ByVal p32 As Boolean, ByVal p33 As Boolean, ByVal p34 As Boolean, ByVal p35 As Boolean, ByVal p36 As Boolean, ByVal p37 As Integer, ByVal p38 As Single, ByVal p39 As Integer, ByVal p40 As Integer, ByVal p41 As Boolean, ByVal p42 As Integer, ByVal p43 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub MakeMovePredictionLIS(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Boolean, ByVal p6 As Boolean, ByVal p7 As Boolean, ByVal p8 As Integer, ByVal p9 As Integer, ByVal p10 As Boolean, ByVal p11 As Boolean, ByVal p12 As Boolean, ByVal p13 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub MakeMovePredictionLIS_Preview(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Boolean)
        Throw New NotImplementedException()
    End Sub
End Class
