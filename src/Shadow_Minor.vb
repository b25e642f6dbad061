''' <summary>
''' STAND-IN: the AI of a minor regime (ai_Arch 2 or 3). No file shows what it does after the
''' settings and city priorities Shadow_Strategic_AI.Run prepares for it, so Run does nothing.
''' </summary>
Public Class Shadow_Minor
    Public Sub New(ByVal aiObj As DC2AIClass)
    End Sub

    Public Sub Run()
    End Sub
End Class

''' <summary>
''' STAND-IN: the AI of an ai_Arch 4 regime. No file shows what it does after the settings and
''' city priorities Shadow_Strategic_AI.Run prepares for it, so Run does nothing.
''' </summary>
Public Class Shadow_MinorAntAI
    Public Sub New(ByVal aiObj As DC2AIClass)
    End Sub

    Public Sub Run()
    End Sub
End Class
