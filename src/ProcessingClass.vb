Public Class ProcessingClass
    Public game As GameClass
    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub
    Public Function LIS_GetLowestPointsOnTrajectory(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Boolean, ByVal p6 As Integer, ByVal p7 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Sub LIS_RemovePointsFromTrajectory(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub LIS_SetNetwork(ByVal p1 As Boolean, ByVal p2 As Boolean, ByVal p3 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub PlayCard(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub SetInitialReconAndZOC(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
End Class
