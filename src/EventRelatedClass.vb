Partial Public Class EventRelatedClass
    Public game As GameClass
    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub
    Public Function CheckStringlistID(ByVal p1 As String, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
End Class
