Public Module SoundMod
    Public Sub PlayAWave(ByVal p1 As String, ByVal p2 As EditClass, ByVal p3 As Boolean, ByVal p4 As Integer)
        Throw New NotImplementedException()
    End Sub
End Module
