' The game keeps DrawMod.TGame and DrawMod.RandyNumber in shared fields, as the program does, so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestGame
    ''' <summary>A game on the shipped scenario, joined as Sub Main joins it.</summary>
    Public Function NewGame() As GameClass
        Dim game As New GameClass()
        DrawMod.TGame = game
        Return game
    End Function

    ''' <summary>The string list with this library name and id, found as the game's own files find it.</summary>
    Public Function List(game As GameClass, libName As String, libId As Integer) As StringListClass
        Return game.Data.StringListObj(game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libName, libId, 0, 0)))
    End Function
End Module
