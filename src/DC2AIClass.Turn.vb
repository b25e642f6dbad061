Partial Public Class DC2AIClass
    ''' <summary>End Turn: runs the AI of each AI regime in turn order, then advances turn and round. Returns what the base screen shows.</summary>
    Public Function EndTurn() As String
        Throw New NotImplementedException()
    End Function
End Class
