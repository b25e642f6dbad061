''' <summary>
''' Stand-in for the sound device: PlayAWave plays nothing. The combat rules ask it for voice-overs.
''' </summary>
Public Module SoundMod
    Public Sub PlayAWave(ByVal path As String, ByVal editObj As EditClass, ByVal loopIt As Boolean, ByVal volume As Integer)
    End Sub
End Module
