Partial Public Class HandyFunctionsclass
    Public game As GameClass
    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub
    Public Function Distance(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetHistoricalUnitByID(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetLocationByID(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetRegimeByID(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetSFTypeByID(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetStringListByID(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetUnitByHistorical(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function HasHexRoad(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function HexFacing(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function HexNeighbour(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer) As Coordinate
        Throw New NotImplementedException()
    End Function
    Public Function IsHexNextToSea(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function IsHexSea(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
End Class
