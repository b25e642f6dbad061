Public Class Shadow_Economic_AI
    Public Sub New(ByVal p1 As DC2AIClass, ByVal p2 As Shadow_Strategic_AI)
    End Sub
    Public Function GetMinimumProdForShortageCalcs(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public itemNeed As Integer()
    Public itemProduction As Integer()
    Public itemQty As Integer()
    Public Sub Run1()
        Throw New NotImplementedException()
    End Sub
    Public Sub Run2()
        Throw New NotImplementedException()
    End Sub
End Class
