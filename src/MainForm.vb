Public Class MainForm
    Inherits Form
    Public game As GameClass
    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub
End Class
