Public Class SimpleList
    Public Sub New()
    End Sub
    Public Sub New(ByVal p1 As Integer)
    End Sub
    Public Sub Add(ByVal p1 As Integer, ByVal p2 As Integer, Optional ByVal p3 As Integer = 0, Optional ByVal p4 As Integer = 0, Optional ByVal p5 As Integer = 0, Optional ByVal p6 As Integer = 0, Optional ByVal p7 As Integer = 0, Optional ByVal p8 As Boolean = False, Optional ByVal p9 As Boolean = False)
        Throw New NotImplementedException()
    End Sub
    Public Sub AddWeight(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Boolean, ByVal p9 As Boolean, ByVal p10 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub AddWeight(ByVal p1 As SimpleList)
        Throw New NotImplementedException()
    End Sub
    Public Function Clone() As SimpleList
        Throw New NotImplementedException()
    End Function
    Public Counter As Integer
    Public Data1 As Integer()
    Public Data2 As Integer()
    Public Data3 As Integer()
    Public Data4 As Integer()
    Public Data5 As Integer()
    Public Function FindData(ByVal p1 As Integer, ByVal p2 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function FindNr(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function FindWeight(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function getHighestId() As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetRandomIdbasedOnWeight() As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetRandomSlotbasedOnWeightWithSeed(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Id As Integer()
    Public Sub Remove(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub RemoveNr(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub RemoveWeight(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Boolean, ByVal p9 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub RemoveWeight(ByVal p1 As SimpleList)
        Throw New NotImplementedException()
    End Sub
    Public Sub removeWeight0orLower()
        Throw New NotImplementedException()
    End Sub
    Public Sub ReverseSort()
        Throw New NotImplementedException()
    End Sub
    Public Sub ReverseSortHighSpeed(ByVal p1 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub Sort()
        Throw New NotImplementedException()
    End Sub
    Public Sub SortHighSpeed()
        Throw New NotImplementedException()
    End Sub
    Public Sub SortOnData5()
        Throw New NotImplementedException()
    End Sub
    Public Function totalWeight() As Integer
        Throw New NotImplementedException()
    End Function
    Public Weight As Integer()
End Class
