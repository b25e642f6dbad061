Partial Public Class HandyFunctionsclass
    Public Function GetAverageEntrenchAboveAuto(ByVal p1 As Integer, ByVal p2 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetHexName(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Boolean) As String
        Throw New NotImplementedException()
    End Function
    Public Function Gethqpow(ByVal p1 As Integer, ByVal p2 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetRomanNumerical(ByVal p1 As Integer) As String
        Throw New NotImplementedException()
    End Function
End Class
