''' <summary>Turn processing services (GameClass.ProcessingObj): card play, recon, and the LIS (supply) network.</summary>
Public Class ProcessingClass
    Public game As GameClass

    ' LIS points a road side carries once it is in the network. No data gives a road's capacity, so it is fixed.
    Private Const RoadLisPoints As Integer = 100

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Plays the card in hand slot handSlot of regime regimeNr: pays its PPCost from ResPts, removes the
    ''' card (from the data and so from the hand), then runs its ExecuteEvent (if any) for the card id in TempVar0,
    ''' as the AI's own card play does. The Boolean's meaning cannot be inferred (the caller passes False); ignored.</summary>
    Public Sub PlayCard(ByVal regimeNr As Integer, ByVal handSlot As Integer, ByVal unused As Boolean)
        Dim regime As RegimeClass = game.Data.RegimeObj(regimeNr)
        Dim card As ActionCardClass = game.Data.ActionCardObj(regime.ActionCard(handSlot))
        regime.ResPts -= card.PPCost
        game.Data.RemoveActionCard(regime.ActionCard(handSlot), False)
        If card.ExecuteEvent > -1 Then game.EventRelatedObj.DoCheckSpecificEvent(card.ExecuteEvent, card.TempVar0, -1, -1, -1, 0, 0, 0, 0, False)
    End Sub

    ''' <summary>Sets the regime's recon (ReconPts) on map 0: 100 on every hex with fog of war off; with it on, 100
    ''' on the regime's hexes and on hexes with or next to one of its units, 0 elsewhere. The data holds no ZOC,
    ''' so there is none to set.</summary>
    Public Sub SetInitialReconAndZOC(ByVal regimeNr As Integer)
        Dim data As DataClass = game.Data
        Dim map As MapClass = data.MapObj(0)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                map.HexObj(x, y).ReconPts(regimeNr) = If(Not data.FOWOn OrElse map.HexObj(x, y).Regime = regimeNr, 100, 0)
            Next
        Next
        For u = 0 To data.UnitCounter
            If data.UnitObj(u).Regime = regimeNr AndAlso data.UnitObj(u).Map = 0 Then
                map.HexObj(data.UnitObj(u).X, data.UnitObj(u).Y).ReconPts(regimeNr) = 100
                For direction = 1 To 6
                    Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(data.UnitObj(u).X, data.UnitObj(u).Y, 0, direction)
                    If n.onmap Then map.HexObj(n.x, n.y).ReconPts(regimeNr) = 100
                Next
            End If
        Next
    End Sub

    ''' <summary>Puts the roads into the LIS network: every side of a hex with a road (RoadType above -1) carries
    ''' at least RoadLisPoints, on hexes of regime regimeNr (-1 = all). Called again after roads are built. The
    ''' two Booleans' meaning cannot be inferred; ignored.</summary>
    Public Sub LIS_SetNetwork(ByVal unused1 As Boolean, ByVal unused2 As Boolean, ByVal regimeNr As Integer)
        Dim map As MapClass = game.Data.MapObj(0)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                Dim hex As HexClass = map.HexObj(x, y)
                If regimeNr = -1 OrElse hex.Regime = regimeNr Then
                    For side = 0 To 5
                        If hex.RoadType(side) > -1 Then hex.LISpoints(side) = Math.Max(hex.LISpoints(side), RoadLisPoints)
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>The lowest LISpoints on the route of the last move prediction (EditObj.TempCameFrom(0)) from
    ''' (fromX, fromY) to (toX, toY); 0 when the route does not lead there. The Boolean and the last argument's
    ''' meaning cannot be inferred (callers pass True, 1); mapNr is 0.</summary>
    Public Function LIS_GetLowestPointsOnTrajectory(ByVal toX As Integer, ByVal toY As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal unused1 As Boolean, ByVal mapNr As Integer, ByVal unused2 As Integer) As Integer
        Dim sides As List(Of Integer()) = TrajectorySides(toX, toY, fromX, fromY)
        If sides.Count = 0 Then Return 0
        Return sides.Min(Function(s) game.Data.MapObj(0).HexObj(s(0), s(1)).LISpoints(s(2)))
    End Function

    ''' <summary>Uses `points` LIS on every side of the route of the last move prediction ending at (toX, toY):
    ''' LISpoints drop by it (not below 0) and LIStotalHistory, the use made of the side, grows by it. The last
    ''' three arguments' meaning cannot be inferred (callers pass -1, 1, 1); ignored.</summary>
    Public Sub LIS_RemovePointsFromTrajectory(ByVal toX As Integer, ByVal toY As Integer, ByVal points As Integer, ByVal unused1 As Integer, ByVal unused2 As Integer, ByVal unused3 As Integer)
        For Each s As Integer() In TrajectorySides(toX, toY, -1, -1)
            Dim hex As HexClass = game.Data.MapObj(0).HexObj(s(0), s(1))
            hex.LISpoints(s(2)) = Math.Max(0, hex.LISpoints(s(2)) - points)
            hex.LIStotalHistory(s(2)) += points
        Next
    End Sub

    ' The hex sides {x, y, slot} a route uses, walking from (x, y) back through EditObj.TempCameFrom(0) to the
    ' start of the prediction: per step the side of each hex facing the other (slot 6 for a sea hex, which has
    ' one value, used once). Empty when no route ends at (startX, startY) (-1: at any start).
    Private Function TrajectorySides(ByVal x As Integer, ByVal y As Integer, ByVal startX As Integer, ByVal startY As Integer) As List(Of Integer())
        Dim sides As New List(Of Integer())
        Dim cameFrom As Coordinate(,) = game.EditObj.TempCameFrom(0).Value
        Dim cur As Coordinate
        cur.x = x
        cur.y = y
        Dim prev As Coordinate = cameFrom(x, y)
        While prev.onmap
            Dim direction As Integer = game.HandyFunctionsObj.HexFacing(cur.x, cur.y, 0, prev.x, prev.y, 0)
            AddSide(sides, cur.x, cur.y, SideSlot(cur.x, cur.y, direction))
            AddSide(sides, prev.x, prev.y, SideSlot(prev.x, prev.y, (direction + 2) Mod 6 + 1))
            cur = prev
            prev = cameFrom(cur.x, cur.y)
        End While
        If startX > -1 AndAlso (cur.x <> startX OrElse cur.y <> startY) Then sides.Clear()
        Return sides
    End Function

    ' A sea hex's one slot is used once however often the route passes it.
    Private Sub AddSide(ByVal sides As List(Of Integer()), ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer)
        If Not sides.Any(Function(s) s(0) = x AndAlso s(1) = y AndAlso s(2) = slot) Then sides.Add({x, y, slot})
    End Sub

    Private Function SideSlot(ByVal x As Integer, ByVal y As Integer, ByVal direction As Integer) As Integer
        Return If(game.HandyFunctionsObj.IsHexSea(x, y, 0), 6, direction - 1)
    End Function
End Class
