' Lays a road between two locations. It marks the hexes of two zones in a temporary grid and runs
' a move prediction from the first location. It then walks the predicted came-from chain back from
' the second location, writing the road type onto both sides of every hex edge it crosses.
Option Strict Off
Option Explicit On
Imports System.Math

Partial Public Class Shadow_Strategic_AI

    ''' <summary>
    ''' Returns True only when at least one hex-side road value actually changed. Returns False when
    ''' the first prediction already costs 999 or less at the target, or when the second one costs
    ''' more than 999.
    ''' </summary>
    Function Helper_MakeRoad(ByVal locnr1 As Integer, ByVal locnr2 As Integer, ByVal zoneNr1 As Integer, ByVal zoneNr2 As Integer) As Boolean
        'makes a road from a location to another via the hexes with zoneNr1 and zoneNr2 only
        'currently cannot handle the case of different directions as origin hexes

        ReDim DrawMod.TGame.EditObj.tempZoneTest(DrawMod.TGame.Data.MapObj(0).MapWidth, DrawMod.TGame.Data.MapObj(0).MapHeight)

        Dim zoneVarNr As Integer = data.FindLibVar("zones", "SE_Data")
        Dim zoneNr As Integer
        ' Every hex is cleared to 0, then set to 1 only if its zones library variable equals
        ' either zone number.
        For x As Integer = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For y As Integer = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                DrawMod.TGame.EditObj.tempZoneTest(x, y) = 0
                zoneNr = data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneVarNr)
                If zoneNr = zoneNr1 Or zoneNr = zoneNr2 Then
                    DrawMod.TGame.EditObj.tempZoneTest(x, y) = 1
                End If
            Next
        Next

        Dim currentx As Integer = data.LocObj(locnr1).X
        Dim currenty As Integer = data.LocObj(locnr1).Y
        Dim targetx As Integer = data.LocObj(locnr2).X
        Dim targety As Integer = data.LocObj(locnr2).Y

        Dim newRoadType As Integer = 0
        Dim fromdir As Integer
        Dim todir As Integer
        Dim changeMade As Boolean
        Dim Regime As Integer = data.MapObj(0).HexObj(currentx, currenty).Regime

        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(Regime, 9, 0, 999, currentx, currenty, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 39, -1, 0, True, True, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

        ' Exit Function leaves the Boolean result at its default False.
        If DrawMod.TGame.EditObj.TempValue(0).Value(data.LocObj(locnr2).X, data.LocObj(locnr2).Y) <= 999 Then Exit Function
        changeMade = False

        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(Regime, 9, 0, 999, currentx, currenty, 0, False, True, False, True, True, True, True, False, False, True, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 39, -1, 0, True, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

        Dim currentCo As Coordinate
        currentCo.x = targetx
        currentCo.y = targety
        currentCo.onmap = True

        Dim prevCo As Coordinate

        If DrawMod.TGame.EditObj.TempValue(0).Value(targetx, targety) > 999 Then Return False

        ' Walks backward from the target; the loop ends at the first came-from entry whose onmap
        ' is False.
        While currentCo.onmap
            prevCo = currentCo
            currentCo = DrawMod.TGame.EditObj.TempCameFrom(0).Value(prevCo.x, prevCo.y)

            If currentCo.onmap Then

                fromdir = DrawMod.TGame.HandyFunctionsObj.HexFacing(prevCo.x, prevCo.y, 0, currentCo.x, currentCo.y, 0)
                ' This is the opposite side, wrapped to 1..6: fromdir 5 gives 8, which becomes 2.
                todir = fromdir + 3
                If todir > 6 Then todir = todir - 6

                ' RoadType is zero-based, so direction d is stored at index d-1. Both hexes
                ' sharing the edge are updated, so the road reads the same from either side.
                If data.MapObj(0).HexObj(prevCo.x, prevCo.y).RoadType(fromdir - 1) <> newRoadType Then
                    data.MapObj(0).HexObj(prevCo.x, prevCo.y).RoadType(fromdir - 1) = newRoadType
                    changeMade = True
                End If

                If data.MapObj(0).HexObj(currentCo.x, currentCo.y).RoadType(todir - 1) <> newRoadType Then
                    data.MapObj(0).HexObj(currentCo.x, currentCo.y).RoadType(todir - 1) = newRoadType
                    changeMade = True
                End If
            End If
        End While

        Return changeMade
    End Function
End Class
