Public Module DrawMod
    Public Sub DrawFilledCircle(ByVal p1 As Graphics, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Integer, ByVal p9 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub DrawMessFrame(ByVal p1 As Bitmap, ByVal p2 As Graphics, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub DrawSimple(ByVal p1 As Graphics, ByVal p2 As Bitmap, ByVal p3 As Integer, ByVal p4 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub DrawSimplePart2(ByVal p1 As Graphics, ByVal p2 As Bitmap, ByVal p3 As Rectangle, ByVal p4 As Rectangle)
        Throw New NotImplementedException()
    End Sub
    Public Sub DrawTextColouredMarc(ByVal p1 As Graphics, ByVal p2 As String, ByVal p3 As Font, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Color, ByVal p7 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub DrawWithArtCode(ByVal p1 As Graphics, ByVal p2 As Bitmap, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Integer, ByVal p9 As Integer, ByVal p10 As Integer, ByVal p11 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public RandyNumber As System.Random
    Public TGame As GameClass
End Module
