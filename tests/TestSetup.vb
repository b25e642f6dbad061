' The game keeps DrawMod.TGame and DrawMod.RandyNumber in shared fields, as the program does, so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestGame
    ''' <summary>A game on the shipped scenario, joined as Sub Main joins it.</summary>
    Public Function NewGame() As GameClass
        Dim game As New GameClass()
        DrawMod.TGame = game
        Return game
    End Function
End Module
