Public Class WindowReturnClass
    Public Sub New()
    End Sub
    Public Sub AddCommand(ByVal p1 As Integer, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub SetFlag(ByVal p1 As Boolean)
        Throw New NotImplementedException()
    End Sub
End Class
