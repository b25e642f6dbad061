Public Class TextButtonPartClass
    Inherits SubPartClass
    Public Sub New(ByVal p1 As String, ByVal p2 As Integer, ByVal p3 As String, ByVal p4 As Bitmap, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Boolean, ByVal p8 As Boolean, ByVal p9 As Integer, ByVal p10 As Integer, ByVal p11 As Font, ByVal p12 As Boolean, ByVal p13 As Boolean, ByVal p14 As String, ByVal p15 As Object, ByVal p16 As Boolean, ByVal p17 As Integer, ByVal p18 As Integer, ByVal p19 As Integer, ByVal p20 As Integer)
        MyBase.New(1, 1)
    End Sub
End Class
