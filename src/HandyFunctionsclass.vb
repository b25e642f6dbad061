''' <summary>
''' Look-ups over the game's data (by id to index, -1 when none) and the hex grid geometry.
''' The grid has columns offset: odd columns sit half a hex lower. Directions run clockwise,
''' 1 = north, 2 = north-east, 3 = south-east, 4 = south, 5 = south-west, 6 = north-west, so the
''' opposite side of direction d is d + 3 (wrapped into 1..6). The map does not wrap.
''' </summary>
Partial Public Class HandyFunctionsclass
    Public game As GameClass

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Slot in StringListObj of the list with this ID.</summary>
    Public Function GetStringListByID(ByVal listId As Integer) As Integer
        Return game.Data.StringListObj.FindIndex(Function(sl) sl.ID = listId)
    End Function

    Public Function GetLocationByID(ByVal locId As Integer) As Integer
        Return Array.FindIndex(game.Data.LocObj, Function(l) l.ID = locId)
    End Function

    Public Function GetRegimeByID(ByVal regimeId As Integer) As Integer
        Return Array.FindIndex(game.Data.RegimeObj, Function(r) r.id = regimeId)
    End Function

    Public Function GetHistoricalUnitByID(ByVal historicalId As Integer) As Integer
        Return Array.FindIndex(game.Data.HistoricalUnitObj, Function(h) h.ID = historicalId)
    End Function

    Public Function GetSFTypeByID(ByVal sfTypeId As Integer) As Integer
        Return Array.FindIndex(game.Data.SFTypeObj, Function(t) t.Id = sfTypeId)
    End Function

    ''' <summary>Index of the unit whose historical unit index is historicalNr.</summary>
    Public Function GetUnitByHistorical(ByVal historicalNr As Integer) As Integer
        Return Array.FindIndex(game.Data.UnitObj, Function(u) u.Historical = historicalNr)
    End Function

    ''' <summary>
    ''' The hex next to (x, y) in direction 1..6; onmap False when it lies off the map. Direction 0
    ''' counts as 6, so loops over 0..5 and over 1..6 both see all six sides.
    ''' </summary>
    Public Function HexNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal direction As Integer) As Coordinate
        Dim lower As Integer = x And 1 ' odd columns sit lower, so their side neighbours are one row further down
        Dim dx As Integer() = {0, 1, 1, 0, -1, -1}
        Dim dy As Integer() = {-1, lower - 1, lower, 1, lower, lower - 1}
        Dim d As Integer = (direction + 5) Mod 6
        Dim c As Coordinate
        c.x = x + dx(d)
        c.y = y + dy(d)
        c.onmap = c.x >= 0 And c.y >= 0 And c.x <= game.Data.MapObj(map).MapWidth And c.y <= game.Data.MapObj(map).MapHeight
        Return c
    End Function

    ''' <summary>Steps between two hexes, at most maxDistance (the maps are ignored: there is one).</summary>
    Public Function Distance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal maxDistance As Integer) As Integer
        ' Cube coordinates of the column-offset grid: z = y - (x - x And 1) / 2.
        Dim z1 As Integer = y1 - (x1 - (x1 And 1)) \ 2
        Dim z2 As Integer = y2 - (x2 - (x2 And 1)) \ 2
        Dim steps As Integer = Math.Max(Math.Abs(x1 - x2), Math.Max(Math.Abs(z1 - z2), Math.Abs((-x1 - z1) - (-x2 - z2))))
        Return Math.Min(steps, maxDistance)
    End Function

    ''' <summary>Direction 1..6 from the first hex toward the second: the side whose neighbour is nearest to it.</summary>
    Public Function HexFacing(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim best As Integer = 1
        Dim bestDistance As Integer = Integer.MaxValue
        For d = 1 To 6
            Dim c As Coordinate = HexNeighbour(x1, y1, map1, d)
            Dim dist As Integer = Distance(c.x, c.y, map1, x2, y2, map2, Integer.MaxValue)
            If dist < bestDistance Then best = d : bestDistance = dist
        Next
        Return best
    End Function

    Public Function IsHexSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Return game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea
    End Function

    Public Function IsHexNextToSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        For d = 1 To 6
            Dim c As Coordinate = HexNeighbour(x, y, map, d)
            If c.onmap AndAlso IsHexSea(c.x, c.y, map) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when a road leaves the hex on any side.</summary>
    Public Function HasHexRoad(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Return game.Data.MapObj(map).HexObj(x, y).RoadType.Any(Function(r) r > -1)
    End Function
End Class
