''' <summary>
''' The unit, subformation and move-prediction helpers the strategic AI calls. A unit's strength is
''' the sum over its subformations (SFList) of quantity times the SF type's values.
''' </summary>
Partial Public Class HandyFunctionsclass
    ' Unreached hexes in a move prediction; callers treat anything above 999 as out of range.
    Private Const NotReached As Integer = 9999
    ' Units have no action points or experience in this data model: a unit starts its turn with
    ' full action points (100) and 30 is the experience the callers treat as neutral (power * xp / 30).
    Private Const FullAp As Integer = 100
    Private Const NeutralXp As Integer = 30

    ' Sum over the unit's subformations of quantity x selector(SF, SF type); readiness-scaled if asked.
    Private Function SumOverSFs(ByVal unitNr As Integer, ByVal withReadiness As Boolean, ByVal selector As Func(Of SFClass, SFTypeClass, Integer)) As Integer
        Dim total As Single = 0
        For n = 0 To game.Data.UnitObj(unitNr).SFCount
            Dim sf As SFClass = game.Data.SFObj(game.Data.UnitObj(unitNr).SFList(n))
            total += sf.Qty * selector(sf, game.Data.SFTypeObj(sf.Type)) * If(withReadiness, sf.Rdn / 100.0F, 1.0F)
        Next
        Return CInt(total)
    End Function

    ''' <summary>Power points of the unit; air SFs left out when excludeAir; scaled by readiness unless fullStrength.</summary>
    Public Function GetPowerPtsAbsolute(ByVal unitNr As Integer, ByVal excludeAir As Boolean, ByVal fullStrength As Boolean) As Integer
        Return SumOverSFs(unitNr, Not fullStrength, Function(sf, t) If(excludeAir And t.Theater = 2, 0, t.PowerPts))
    End Function

    ''' <summary>
    ''' Power points of the unit (regimeNr, the regime asking, sees every unit), optionally only land,
    ''' air or navy SFs, only one SF type (sfTypeFilter > -1) or only artillery; readiness-scaled
    ''' when withReadiness.
    ''' </summary>
    Public Function GetPower(ByVal unitNr As Integer, ByVal regimeNr As Integer, ByVal landOnly As Boolean, ByVal airOnly As Boolean, ByVal withReadiness As Boolean, ByVal sfTypeFilter As Integer, ByVal artilleryOnly As Boolean, ByVal navyOnly As Boolean) As Integer
        Return SumOverSFs(unitNr, withReadiness, Function(sf, t) If((landOnly And t.Theater <> 0) Or (airOnly And t.Theater <> 2) Or (navyOnly And t.Theater <> 1) Or (artilleryOnly And t.ArtRange < 1) Or (sfTypeFilter > -1 And sf.Type <> sfTypeFilter), 0, t.PowerPts))
    End Function

    ''' <summary>Percent of the unit's power points in SFs with an artillery range.</summary>
    Public Function GetArtPercent(ByVal unitNr As Integer, ByVal withReadiness As Boolean) As Integer
        Dim all As Integer = GetPower(unitNr, -1, False, False, withReadiness, -1, False, False)
        If all < 1 Then Return 0
        Return CInt(100 * GetPower(unitNr, -1, False, False, withReadiness, -1, True, False) / all)
    End Function

    ''' <summary>Transport weight of the unit (quantity x SF type weight), air or navy SFs left out if asked.</summary>
    Public Function GetUnitWeight(ByVal unitNr As Integer, ByVal excludeAir As Boolean, ByVal excludeNavy As Boolean) As Integer
        Return SumOverSFs(unitNr, False, Function(sf, t) If((excludeAir And t.Theater = 2) Or (excludeNavy And t.Theater = 1), 0, t.Weight))
    End Function

    ''' <summary>Quantity-weighted average readiness of the unit's SFs, 0 without SFs.</summary>
    Public Function GetAverageRdn(ByVal unitNr As Integer) As Integer
        Dim qty As Integer = SumOverSFs(unitNr, False, Function(sf, t) 1)
        If qty < 1 Then Return 0
        Return CInt(SumOverSFs(unitNr, False, Function(sf, t) sf.Rdn) / qty)
    End Function

    Public Function GetAverageXp(ByVal unitNr As Integer) As Integer
        Return NeutralXp
    End Function

    Public Function GetLowestAp(ByVal unitNr As Integer, ByVal airOnly As Boolean) As Integer
        Return FullAp
    End Function

    ''' <summary>True when one of the unit's SFs is of an air type (Theater 2); readyOnly asks readiness
    ''' above 0, bombersOnly an attack on unit group 0, fightersOnly one on unit group 2 (air).</summary>
    Public Function HasUnitAirSF(ByVal unitNr As Integer, ByVal readyOnly As Boolean, ByVal bombersOnly As Boolean, ByVal fightersOnly As Boolean) As Boolean
        For n = 0 To game.Data.UnitObj(unitNr).SFCount
            Dim sf As SFClass = game.Data.SFObj(game.Data.UnitObj(unitNr).SFList(n))
            Dim t As SFTypeClass = game.Data.SFTypeObj(sf.Type)
            If t.Theater = 2 And sf.Qty > 0 And (Not readyOnly Or sf.Rdn > 0) And (Not bombersOnly Or t.AttackPower(0) > 0) And (Not fightersOnly Or t.AttackPower(2) > 0) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when one of the unit's SFs has SFTypeVar(varNr) from minValue to maxValue (-1 = no upper bound).</summary>
    Public Function HasUnitSFTypeVar(ByVal unitNr As Integer, ByVal varNr As Integer, ByVal minValue As Integer, ByVal maxValue As Integer) As Boolean
        For n = 0 To game.Data.UnitObj(unitNr).SFCount
            Dim value As Integer = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unitNr).SFList(n)).Type).SFTypeVar(varNr)
            If value >= minValue And (maxValue = -1 Or value <= maxValue) Then Return True
        Next
        Return False
    End Function

    ' Air range in hexes of one air SF type: a unit's full action points over the AP cost per hex
    ' (AirAPRule), taken as at least 10, the highest of the floors the AI puts on AirAPRule when it
    ' rates air models. The callers give no range rule; this one is a stand-in.
    Private Function AirRange(ByVal t As SFTypeClass) As Integer
        Return CInt(Math.Floor(FullAp / Math.Max(10, t.AirAPRule)))
    End Function

    ''' <summary>Longest air range (hexes) among the unit's air SFs, 0 without.</summary>
    Public Function GetMaxAirRange(ByVal unitNr As Integer) As Integer
        Dim best As Integer = 0
        For n = 0 To game.Data.UnitObj(unitNr).SFCount
            Dim t As SFTypeClass = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unitNr).SFList(n)).Type)
            If t.Theater = 2 Then best = Math.Max(best, AirRange(t))
        Next
        Return best
    End Function

    ''' <summary>Range (hexes) the unit's air SFs reach together: the shortest among them, 0 without.</summary>
    Public Function GetUnitAirRangeInHex(ByVal unitNr As Integer) As Integer
        Dim range As Integer = -1
        For n = 0 To game.Data.UnitObj(unitNr).SFCount
            Dim t As SFTypeClass = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unitNr).SFList(n)).Type)
            If t.Theater = 2 And (range = -1 Or AirRange(t) < range) Then range = AirRange(t)
        Next
        Return Math.Max(0, range)
    End Function

    ''' <summary>Combat value of an SF type: its average attack over all target groups plus its average hit points
    ''' (the callers give no formula; this one is a stand-in).</summary>
    Public Function GetSFTypeCombatValueScore(ByVal sfTypeNr As Integer) As Integer
        Dim t As SFTypeClass = game.Data.SFTypeObj(sfTypeNr)
        Return CInt(t.AttackPower.Average() + t.HitPoints.Average())
    End Function

    ''' <summary>Production cost score of an SF type: no SF type holds a cost, so its power points stand for it.</summary>
    Public Function GetSFTypeProdCostScore(ByVal sfTypeNr As Integer) As Integer
        Return game.Data.SFTypeObj(sfTypeNr).PowerPts
    End Function

    ''' <summary>The highest HQ above the unit (following HQ links), -1 when it has none.</summary>
    Public Function GetTopHQ(ByVal unitNr As Integer) As Integer
        Dim top As Integer = -1
        Dim steps As Integer = 0
        Do While game.Data.UnitObj(unitNr).HQ > -1 And steps <= game.Data.UnitCounter
            top = game.Data.UnitObj(unitNr).HQ
            unitNr = top
            steps += 1
        Loop
        Return top
    End Function

    ''' <summary>True when hqNr is one of the HQs above the unit.</summary>
    Public Function IsUnitInHQChain(ByVal unitNr As Integer, ByVal hqNr As Integer) As Boolean
        Dim steps As Integer = 0
        Do While game.Data.UnitObj(unitNr).HQ > -1 And steps <= game.Data.UnitCounter
            unitNr = game.Data.UnitObj(unitNr).HQ
            If unitNr = hqNr Then Return True
            steps += 1
        Loop
        Return False
    End Function

    ''' <summary>The historical unit whose graphics a new battle group of the regime takes: the first battle group of that regime.</summary>
    Public Function GetBattlegroupTemplate(ByVal regimeNr As Integer) As Integer
        For n = 0 To game.Data.UnitCounter
            Dim h As Integer = game.Data.UnitObj(n).Historical
            If game.Data.UnitObj(n).Regime = regimeNr And h > -1 AndAlso game.Data.HistoricalUnitObj(h).BattleGroup > 0 Then Return h
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Cheapest-path search on map 0 from (x, y): EditObj.TempValue(0) gets the cost of each hex
    ''' (NotReached where the cost would pass maxCost), EditObj.TempCameFrom(0) the hex it is
    ''' entered from (onmap False at the start and at unreached hexes). stepCost gives the cost of
    ''' the step from one hex to a neighbour in direction 1-6, or -1 when it is barred.
    ''' </summary>
    Private Sub CheapestPaths(ByVal x As Integer, ByVal y As Integer, ByVal maxCost As Integer, ByVal stepCost As Func(Of Integer, Integer, Integer, Integer, Integer, Integer))
        Dim map As MapClass = game.Data.MapObj(0)
        Dim edit As EditClass = game.EditObj
        edit.TempValue = {New ValueMatrixClass}
        edit.TempCameFrom = {New CoordMatrixClass}
        ReDim edit.TempValue(0).Value(map.MapWidth, map.MapHeight)
        ReDim edit.TempCameFrom(0).Value(map.MapWidth, map.MapHeight)
        Dim cost As Integer(,) = edit.TempValue(0).Value
        Dim done(map.MapWidth, map.MapHeight) As Boolean
        For hx = 0 To map.MapWidth
            For hy = 0 To map.MapHeight
                cost(hx, hy) = NotReached
            Next
        Next
        cost(x, y) = 0
        Do
            ' Take the cheapest hex not done yet (the maps are small).
            Dim bx As Integer = -1, by As Integer = -1
            For hx = 0 To map.MapWidth
                For hy = 0 To map.MapHeight
                    If Not done(hx, hy) And cost(hx, hy) <= maxCost AndAlso (bx = -1 OrElse cost(hx, hy) < cost(bx, by)) Then bx = hx : by = hy
                Next
            Next
            If bx = -1 Then Exit Do
            done(bx, by) = True
            For direction = 1 To 6
                Dim c As Coordinate = HexNeighbour(bx, by, 0, direction)
                If c.onmap AndAlso Not done(c.x, c.y) Then
                    Dim stepValue As Integer = stepCost(bx, by, c.x, c.y, direction)
                    If stepValue > -1 AndAlso cost(bx, by) + stepValue < cost(c.x, c.y) AndAlso cost(bx, by) + stepValue <= maxCost Then
                        cost(c.x, c.y) = cost(bx, by) + stepValue
                        edit.TempCameFrom(0).Value(c.x, c.y) = New Coordinate With {.x = bx, .y = by, .onmap = True}
                    End If
                End If
            Next
        Loop
    End Sub

    ' Move cost of the step from (fx, fy) to its neighbour (tx, ty) on side direction for moveType:
    ' the road's overrule when the hex left has a road on that side, else the landscape's cost of
    ' (tx, ty). Sea is barred.
    Private Function LandStepCost(ByVal moveType As Integer, ByVal roadsOnly As Boolean, ByVal mask As Integer(,), ByVal fx As Integer, ByVal fy As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal direction As Integer) As Integer
        Dim target As HexClass = game.Data.MapObj(0).HexObj(tx, ty)
        Dim road As Integer = game.Data.MapObj(0).HexObj(fx, fy).RoadType(direction - 1)
        If IsHexSea(tx, ty, 0) Then Return -1
        If Not IsNothing(mask) AndAlso mask(tx, ty) = 0 Then Return -1
        If road > -1 Then Return Math.Max(1, game.Data.RoadTypeObj(road).MoveCostOverrule(moveType))
        If roadsOnly Then Return -1
        Return Math.Max(1, game.Data.LandscapeTypeObj(target.LandscapeType).MoveCost(moveType))
    End Function

    ''' <summary>
    ''' Move prediction for a unit of regimeNr with moveType from (x, y) on map, up to maxCost:
    ''' fills EditObj.TempValue(0) with the move cost of each hex (NotReached = out of range) and
    ''' EditObj.TempCameFrom(0) with the path back. roadsOnly keeps to existing roads;
    ''' onlyZoneTestHexes keeps to the hexes marked 1 in EditObj.tempZoneTest. The other parameters
    ''' are not used.
    ''' </summary>
    Public Sub MakeMovePrediction2(ByVal regimeNr As Integer, ByVal moveType As Integer, ByVal unitNr As Integer, ByVal maxCost As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer,
                                   ByVal option8 As Boolean, ByVal option9 As Boolean, ByVal option10 As Boolean, ByVal option11 As Boolean, ByVal option12 As Boolean, ByVal option13 As Boolean, ByVal option14 As Boolean, ByVal option15 As Boolean, ByVal option16 As Boolean, ByVal option17 As Boolean, ByVal option18 As Boolean, ByVal option19 As Integer,
                                   ByVal option20 As Boolean, ByVal option21 As Boolean, ByVal option22 As Boolean, ByVal option23 As Boolean, ByVal option24 As Integer, ByVal option25 As Integer, ByVal option26 As Integer, ByVal option27 As Integer, ByVal option28 As Integer, ByVal option29 As Integer, ByVal option30 As Integer, ByVal option31 As Integer,
                                   ByVal onlyZoneTestHexes As Boolean, ByVal roadsOnly As Boolean, ByVal option34 As Boolean, ByVal option35 As Boolean, ByVal option36 As Boolean, ByVal option37 As Integer, ByVal option38 As Single, ByVal option39 As Integer, ByVal option40 As Integer, ByVal option41 As Boolean, ByVal option42 As Integer, ByVal option43 As Integer)
        Dim mask As Integer(,) = If(onlyZoneTestHexes, game.EditObj.tempZoneTest, Nothing)
        CheapestPaths(x, y, maxCost, Function(fx, fy, tx, ty, direction) LandStepCost(moveType, roadsOnly, mask, fx, fy, tx, ty, direction))
    End Sub

    ''' <summary>
    ''' Reach of the logistics (LIS) network from (x, y), up to maxPoints: road steps cost 1, sea
    ''' steps 2, other land the landscape's cost of move type 0. EditObj.TempValue(0) gets the
    ''' points left on arrival plus 1 (so every reached hex is positive, unreached 0) and
    ''' EditObj.TempCameFrom(0) the route back. The other parameters are not used.
    ''' </summary>
    Public Sub MakeMovePredictionLIS(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regimeNr As Integer, ByVal option5 As Boolean, ByVal option6 As Boolean, ByVal option7 As Boolean, ByVal mode As Integer, ByVal maxPoints As Integer, ByVal option10 As Boolean, ByVal option11 As Boolean, ByVal option12 As Boolean, ByVal option13 As Integer)
        CheapestPaths(x, y, maxPoints, Function(fx, fy, tx, ty, direction)
                                           If IsHexSea(tx, ty, 0) Then Return 2
                                           If game.Data.MapObj(0).HexObj(fx, fy).RoadType(direction - 1) > -1 Then Return 1
                                           Return Math.Max(1, game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(tx, ty).LandscapeType).MoveCost(0))
                                       End Function)
        Dim value As Integer(,) = game.EditObj.TempValue(0).Value
        For hx = 0 To value.GetUpperBound(0)
            For hy = 0 To value.GetUpperBound(1)
                value(hx, hy) = If(value(hx, hy) > maxPoints, 0, maxPoints - value(hx, hy) + 1)
            Next
        Next
    End Sub

    ''' <summary>The LIS reach from (x, y) as MakeMovePredictionLIS gives it with its defaults.</summary>
    Public Sub MakeMovePredictionLIS_Preview(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regimeNr As Integer, ByVal withAssets As Boolean)
        MakeMovePredictionLIS(x, y, map, regimeNr, False, False, False, 0, 999, False, False, False, -1)
    End Sub
End Class
