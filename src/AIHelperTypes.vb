''' <summary>Element of EditClass.TempValue: a value per hex of the map (e.g. move cost of a prediction).</summary>
Public Class ValueMatrixClass
    Public Value As Integer(,)
End Class

''' <summary>Element of EditClass.TempCameFrom: per hex the hex a path came from (onmap False at its start).</summary>
Public Class CoordMatrixClass
    Public Value As Coordinate(,)
End Class

''' <summary>A list with String ids and the parallel Weight and Data1..Data5 arrays; Counter is the last index.</summary>
Public Class SimpleStringList
    Public Counter As Integer = -1
    Public Id As String() = {}
    Public Weight As Integer() = {}
    Public Data1 As Integer() = {}
    Public Data2 As Integer() = {}
    Public Data3 As Integer() = {}
    Public Data4 As Integer() = {}
    Public Data5 As Integer() = {}

    ''' <summary>Appends an entry. With checkExisting an entry of the same id is overwritten instead. The last
    ''' Boolean's meaning cannot be inferred; ignored.</summary>
    Public Sub Add(ByVal newId As String, ByVal newWeight As Integer, Optional ByVal d1 As Integer = 0, Optional ByVal d2 As Integer = 0, Optional ByVal d3 As Integer = 0, Optional ByVal d4 As Integer = 0, Optional ByVal d5 As Integer = 0, Optional ByVal checkExisting As Boolean = False, Optional ByVal unused As Boolean = False)
        Dim nr As Integer = If(checkExisting, FindNr(newId, -1, -1, -1, -1, -1), -1)
        If nr = -1 Then
            Counter += 1
            nr = Counter
            ReDim Preserve Id(Counter), Weight(Counter), Data1(Counter), Data2(Counter), Data3(Counter), Data4(Counter), Data5(Counter)
        End If
        Id(nr) = newId
        Weight(nr) = newWeight
        Data1(nr) = d1
        Data2(nr) = d2
        Data3(nr) = d3
        Data4(nr) = d4
        Data5(nr) = d5
    End Sub

    ''' <summary>Index of the first entry with this id and the given DataN (-1 = any); -1 when none.</summary>
    Public Function FindNr(ByVal wantedId As String, ByVal d1 As Integer, ByVal d2 As Integer, ByVal d3 As Integer, ByVal d4 As Integer, ByVal d5 As Integer) As Integer
        For i = 0 To Counter
            If Id(i) = wantedId AndAlso (d1 = -1 OrElse Data1(i) = d1) AndAlso (d2 = -1 OrElse Data2(i) = d2) AndAlso (d3 = -1 OrElse Data3(i) = d3) AndAlso (d4 = -1 OrElse Data4(i) = d4) AndAlso (d5 = -1 OrElse Data5(i) = d5) Then Return i
        Next
        Return -1
    End Function
End Class

''' <summary>A list of hexes; counter is the last index (-1 when empty).</summary>
Public Class CoordList
    Public coord As Coordinate() = {}
    Public counter As Integer = -1

    Public Sub Add(ByVal x As Integer, ByVal y As Integer, Optional ByVal data1 As Integer = 0, Optional ByVal data2 As Integer = 0)
        counter += 1
        ReDim Preserve coord(counter)
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).data1 = data1
        coord(counter).data2 = data2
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
