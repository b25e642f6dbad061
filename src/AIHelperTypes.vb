''' <summary>Element of EditClass.TempValue: a value per hex of the map (e.g. move cost of a prediction).</summary>
Public Class ValueMatrixClass
    Public Value As Integer(,)
End Class

''' <summary>Element of EditClass.TempCameFrom: per hex the hex a path came from (onmap False at its start).</summary>
Public Class CoordMatrixClass
    Public Value As Coordinate(,)
End Class

''' <summary>A list with String ids and a parallel Weight array; Counter is the last index. Callers give no data
''' values (0 to Add, -1 to FindNr), so none are kept.</summary>
Public Class SimpleStringList
    Public Counter As Integer = -1
    Public Id As String() = {}
    Public Weight As Integer() = {}

    ''' <summary>Appends an entry. With checkExisting an entry of the same id is overwritten instead. The last
    ''' Boolean's meaning cannot be inferred; ignored.</summary>
    Public Sub Add(ByVal newId As String, ByVal newWeight As Integer, Optional ByVal d1 As Integer = 0, Optional ByVal d2 As Integer = 0, Optional ByVal d3 As Integer = 0, Optional ByVal d4 As Integer = 0, Optional ByVal d5 As Integer = 0, Optional ByVal checkExisting As Boolean = False, Optional ByVal unused As Boolean = False)
        Dim nr As Integer = If(checkExisting, FindNr(newId, -1, -1, -1, -1, -1), -1)
        If nr = -1 Then
            Counter += 1
            nr = Counter
            ReDim Preserve Id(Counter), Weight(Counter)
        End If
        Id(nr) = newId
        Weight(nr) = newWeight
    End Sub

    ''' <summary>Index of the first entry with this id; -1 when none.</summary>
    Public Function FindNr(ByVal wantedId As String, ByVal d1 As Integer, ByVal d2 As Integer, ByVal d3 As Integer, ByVal d4 As Integer, ByVal d5 As Integer) As Integer
        For i = 0 To Counter
            If Id(i) = wantedId Then Return i
        Next
        Return -1
    End Function
End Class

''' <summary>A list of hexes; counter is the last index (-1 when empty).</summary>
Public Class CoordList
    Public coord As Coordinate() = {}
    Public counter As Integer = -1

    Public Sub Add(ByVal x As Integer, ByVal y As Integer)
        counter += 1
        ReDim Preserve coord(counter)
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).onmap = True
    End Sub
End Class

''' <summary>A unit's item stock (UnitClass.items): Id = item type, Weight = quantity.</summary>
Public Class ItemList
    Public list As New SimpleList

    Public Function Clone() As ItemList
        Return New ItemList With {.list = list.Clone()}
    End Function
End Class
