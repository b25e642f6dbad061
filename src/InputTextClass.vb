Public Class InputTextClass
    Inherits SubPartClass
    Public Sub New(ByVal p1 As String, ByVal p2 As Font, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Boolean, ByVal p6 As Integer, ByVal p7 As Boolean, ByVal p8 As Integer)
        MyBase.New(1, 1)
    End Sub
End Class
