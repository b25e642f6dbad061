''' <summary>
''' Creates one game and hands it to DrawMod.TGame before MainForm runs.
''' </summary>
Module StartModule
    Sub Main()
        Dim game As New GameClass()
        DrawMod.TGame = game
        Application.Run(New MainForm(game))
    End Sub
End Module
