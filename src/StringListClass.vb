Public Class StringListClass
    Public Sub AddCol(ByVal p1 As Integer, ByVal p2 As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub AddRowWithData(ByVal ParamArray p1 As String())
        Throw New NotImplementedException()
    End Sub
    Public Data As String(,)
    Public Function FindRow(ByVal p1 As Integer, ByVal p2 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function FindRow2(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function FindRow3(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function FindValue2(ByVal p1 As Integer, ByVal p2 As String, ByVal p3 As Integer, ByVal p4 As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function GetData(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Function GetData2(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As String, ByVal p5 As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Function GetData2Count(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function GetData3(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As String, ByVal p7 As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Function GetHighestValue(ByVal p1 As Integer, ByVal p2 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public ID As Integer
    Public Length As Integer
    Public Sub RemoveRow(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub SetData(ByVal p1 As Integer, ByVal p2 As String, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub SetData2(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As String, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub SetData3(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As String, ByVal p7 As Integer, ByVal p8 As Integer, ByVal p9 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Width As Integer
End Class
