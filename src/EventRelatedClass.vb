Partial Public Class EventRelatedClass
    Public game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>ID of the string list with this library name and library id; -1 when none. The last two arguments are 0 at every call and not used.</summary>
    Public Function CheckStringlistID(ByVal libName As String, ByVal libId As Integer, ByVal unused1 As Integer, ByVal unused2 As Integer) As Integer
        For Each sl In game.Data.StringListObj
            If sl.LibName = libName And sl.LibId = libId Then Return sl.ID
        Next
        Return -1
    End Function
End Class
