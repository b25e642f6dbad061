Public Class Shadow_Minor
    Public Sub New(ByVal p1 As DC2AIClass)
    End Sub
    Public Sub Run()
        Throw New NotImplementedException()
    End Sub
End Class

Public Class Shadow_MinorAntAI
    Public Sub New(ByVal p1 As DC2AIClass)
    End Sub
    Public Sub Run()
        Throw New NotImplementedException()
    End Sub
End Class
