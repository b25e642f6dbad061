Public Class ValueMatrixClass
    Public Value As Integer(,)
End Class

Public Class CoordMatrixClass
    Public Value As Coordinate(,)
End Class

Public Class SimpleStringList
    Public Sub New()
    End Sub
    Public Sub Add(ByVal p1 As String, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Boolean, ByVal p9 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Function FindNr(ByVal p1 As String, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Id As String()
    Public Weight As Integer()
End Class

Public Class CoordList
    Public coord As Coordinate()
    Public counter As Integer
End Class

Public Class ItemList
    Public Function Clone() As ItemList
        Throw New NotImplementedException()
    End Function
    Public list As SimpleList
End Class
