' Chooses, on each AI turn, which islands the current regime's land troops should be shipped to,
' and writes those choices onto the units as navigation targets. DoOceansAnalysis_Troops first
' builds port levels per hex from assets and active trade contracts. It then marks coastal and
' trade-linked hexes, picks one landing hex per island, and totals friendly, in-transit and
' weighted enemy power per island. From these totals it derives a garrison need per friendly
' island, the spare troops on each island, and scored ideal and real target islands, which
' round-based distance and count caps then trim. It sets or clears AINavtargetX/Y on units and
' their HQ groups and leaves its results in the class fields islandX/Y, islandPortLevel, iTarget,
' islandFriendlyTroops and islandEnemyTroops, reading the island map and lists the class already
' holds (iMap, iAll, iFriendly, iAttach).
Partial Public Class Shadow_Strategic_AI


    ''' <summary>
    ''' Works directly on the live unit objects, so each later step sees the targets that earlier
    ''' steps set or cleared. Moving a step changes which units count as free (AINavtargetX below 0)
    ''' or as in transit (AINavtargetX above -1).
    ''' </summary>
    Sub DoOceansAnalysis_Troops(ByVal considerLogistics As Boolean)

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////////
        '
        'FUNCTION : Analyze islands, trader zones and troops to pick transport targets
        '
        '//////////////////////////////////////////////////////////////////////////////////////////////////////////////

        ai.SetTempUnitCategories()

        ' The log is emptied here and again after WriteLog at the end, so each call writes only
        ' its own lines.
        ai.ClearLog()

        Dim readValue, lisValue, codeValue, roundStart, roundEnd, assetId, maxDistance, maxNewTargets, avgPowerPerHex, avgFriendlyWeight, avgIslandWeight, hexX, hexY, contractTotal, homeLocId, homeLocNr As Integer
        Dim coastalMatrix As AIMatrix
        Dim ourTraderZones As SimpleList
        Dim abandonFound As Boolean
        Dim contractList, contractListCopy As SimpleList
        Dim contractMatrix As AIMatrix
        Dim gameSpeedSetting As Integer
        Dim islandDistance(,) As Integer
        Dim ownDistance As AIMatrix
        Dim freeTroops, garrisonNeed As SimpleList
        Dim k, zonesVarSlot, homeIsland, homeIsland2, i, firstTarget As Integer
        Dim idealTarget As SimpleList
        Dim mapHeight As Integer
        Dim tradeCoast As AIMatrix
        Dim islandTraders As SimpleList
        Dim islandAtWar() As Boolean
        Dim mapWidth, x, y, j As Integer
        Dim friendlyLeft As SimpleList
        Dim logName As String = "8001_DoOceansAnalysis_Troops"

        ' slotRegimes is a class field set here, and regimeType is read from it later (column 1
        ' per regime id). Row RegimeId, column 12 holds a location id, which the next two lines
        ' turn into a location index.
        slotRegimes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
        homeLocId = CInt(Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 12)))
        homeLocNr = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(homeLocId)

        Dim islandNeed As SimpleList
        Dim islandTotal As Integer
        Dim enemyUnitCount, enemyTroops, otherTroops, friendlyTroops, transitTroops, enemyThreat, shippingQueue As SimpleList
        Dim pass As Integer
        Dim hexPortLevel(,), hexAssetId(,), hexAssetLevel(,) As Integer
        Dim targetIsland As Integer
        Dim realTarget As SimpleList
        Dim regimeRelation(), regimeType() As Integer
        Dim logText As String
        Dim ownZones As SimpleList
        ' Contract rows are read by column: 1 is the regime id, 2 is the kind (only kind 2 is
        ' used), 3 and 8 are the first hex x/y, 4 and 9 are the second hex x/y, 6 and 7 are the
        ' first and last active round, and 10 is the LIS value.
        Dim slotContracts As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Navy", 555, 0, 0))
        Dim slotUnitTypes, tmp1, tmp2, tmp3, tmp4, tmp5, tmp6, tmp7, tmp8, targetNr As Integer
        Dim neighbour As Coordinate
        Dim islandRegimeShare(,) As Integer
        Dim islandWarPower() As Integer
        Dim neighbour2 As Coordinate
        Dim unitPower() As Integer
        Dim totalThreat, totalOther, totalPower, totalFriendly, landHexCount, totalIslandWeight, hexX2, hexY2 As Integer
        Dim zoneMatrix As New AIMatrix(ai)

        mapWidth = data.MapObj(0).MapWidth
        mapHeight = data.MapObj(0).MapHeight

        Dim dt1 As DataClass = data
        Dim unmodLis, hqNr As Integer
        Dim hqStays As Boolean
        Dim islandSize1, islandSize2, islandSize3, islandSize4, islandSize5, friendlyHere, sizeHere As Integer
        Dim threatMod As Single
        Dim otherPct, friendlyPct, sizePct, otherHere, fromIsland As Integer
        Dim distMatrix As AIMatrix
        Dim friendlyOnIsland, islandWeight, islandData1, islandSizeVal, islandId, needValue, allWeight As Integer
        Dim skipContract As Boolean
        Dim islandFrom, islandTo As Integer
        Dim allowIsland, doubleWeight, halveWeight, tradeLinked, chainLinked, remove1, remove2, remove3, remove4 As Boolean
        Dim assigned, powerSent, target As Integer
        Dim freeList As SimpleList
        Dim powerNeeded, enemyPlus, passes2, pass2, hisNr As Integer
        Dim skipUnit As Boolean
        Dim keepFactor As Single
        Dim canSend As Boolean
        Dim hqHis, subHis As Integer
        Dim hqHasTarget, withHq, atTarget As Boolean
        Dim his1, his2 As Integer
        Dim unmodLis2, roundsLeft As Integer

        ' Index of the hex library variable whose values the scan below copies into zoneMatrix as
        ' zone ids.
        tmp2 = dt1.FindLibVar("Zones", "SE_Data")
        islandTotal = 0

        ownDistance = New AIMatrix(ai)

        ' One scan does three things. It fills the zone id of every hex, sets islandTotal to the
        ' highest island id in iMap (ids run from 1 to islandTotal, and 0 means not an island),
        ' and seeds a 1 on every hex owned by the regime whose turn it is.
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                zoneMatrix.Value(x, y) = data.MapObj(0).HexObj(x, y).GetHexLibVarValue(tmp2)

                If iMap.Value(x, y) > islandTotal Then islandTotal = iMap.Value(x, y)

                If data.MapObj(0).HexObj(x, y).Regime = data.Turn Then
                    ownDistance.Value(x, y) = 1
                End If
            Next
        Next

        ' Spreads values outward from our own hexes. The enemy count below reads values under 99
        ' as a distance from our territory and ignores all other hexes.
        ownDistance.ExpandAndAddValueForAnyRegime(99, False, 9999, True)

        ' ReDim without Preserve creates fresh zero-filled arrays on every call, so nothing from
        ' the previous turn survives. The arrays are indexed by island id and have spare room
        ' beyond islandTotal.
        ReDim islandAtWar(islandTotal)
        ReDim islandX(islandTotal + 999)
        ReDim islandY(islandTotal + 999)
        ReDim islandPortLevel(islandTotal + 999)
        ReDim islandrealPortLevel(islandTotal + 999)
        ReDim islandrealPortAssetId(islandTotal + 999)
        ReDim islandStartEconomicLevel(islandTotal + 99)

        ' contractMatrix collects, per hex, the summed contract weight that later lifts that hex's
        ' port level.
        contractMatrix = New AIMatrix(DrawMod.TGame.DC2AIObj)

        ' Length is the last row index, so the loop visits every row. Each active kind-2 contract
        ' of this regime adds the rounded-up fourth root of its LIS to both end hexes. For
        ' example, LIS 10000 adds 10 and LIS 500 adds ceil(4.73) = 5, so even large contracts
        ' raise a hex's weight slowly.
        For i = ai.game.Data.StringListObj(slotContracts).Length To 0 Step -1
            readValue = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 1)))
            codeValue = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 2)))

            If readValue = RegimeId And codeValue = 2 Then
                hexX = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 3)))
                hexX2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 4)))
                hexY = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 8)))
                hexY2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 9)))
                lisValue = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 10)))
                unmodLis = lisValue
                roundStart = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 6)))
                roundEnd = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 7)))

                ' Both round bounds are inclusive, so a contract whose last round is the current
                ' round still counts.
                If data.Round >= roundStart And data.Round <= roundEnd Then
                    If lisValue > 0 Then
                        contractMatrix.Value(hexX, hexY) += CInt(Math.Ceiling(Math.Sqrt(Math.Sqrt(lisValue))))
                    End If
                    If lisValue > 0 Then
                        contractMatrix.Value(hexX2, hexY2) += CInt(Math.Ceiling(Math.Sqrt(Math.Sqrt(lisValue))))
                    End If
                End If
            End If
        Next

        ''''''''''''
        '
        'Get hex highest port level
        '
        '''''''''''''

        hexPortLevel = New Integer(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight) {}
        hexAssetLevel = New Integer(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight) {}
        hexAssetId = New Integer(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight) {}

        For x = 0 To mapWidth
            For y = 0 To mapHeight
                ' -2 marks a hex with no asset. Any asset lifts its hex to at least 0 below, even
                ' one whose type gets no ranking (codeValue 0).
                hexPortLevel(x, y) = -2
            Next
        Next

        For i = 0 To islandTotal
            ' Starting score for the landing-hex scan. An island keeps -200, and zeroed landing
            ' coordinates, when none of its coastal hexes scores higher.
            islandPortLevel(i) = -200
        Next

        ' Asset rows are read by column: 3 and 4 are the hex, 9 is the asset id and 1 is the asset
        ' type code. An x or y of -1 means the asset is not on the map, and such rows are skipped.
        For j = 0 To data.StringListObj(slotAssets).Length
            hexX = CInt(Val(data.StringListObj(slotAssets).Data(j, 3)))
            hexY = CInt(Val(data.StringListObj(slotAssets).Data(j, 4)))

            If hexX > -1 And hexY > -1 Then
                assetId = CInt(Val(data.StringListObj(slotAssets).Data(j, 9)))
                readValue = CInt(Val(data.StringListObj(slotAssets).Data(j, 1)))

                codeValue = 0

                ' Type 581 ranks lowest, with port code 1 and asset level 1, and it only claims a
                ' hex that has no asset level yet.
                If readValue = 581 And 1 > hexAssetLevel(hexX, hexY) Then
                    codeValue = 1
                    hexAssetLevel(hexX, hexY) = 1
                    hexAssetId(hexX, hexY) = assetId
                End If

                ' Types 591 to 599 map to port codes 2 to 10 and to asset levels 2 to 10. For
                ' example, 593 gives code 4 and level 4.
                If readValue >= 591 And readValue <= 599 Then
                    codeValue = readValue - 590
                    codeValue += 1

                    If hexAssetLevel(hexX, hexY) < readValue - 589 Then
                        hexAssetLevel(hexX, hexY) = readValue - 589
                        hexAssetId(hexX, hexY) = assetId
                    End If
                End If

                ' Types 571 to 579 map to port codes 11 to 19, so any of them outranks every 59x
                ' type, but their asset level uses the same 2 to 10 scale. For example, 572 gives
                ' code 12 and level 3. hexAssetId follows the highest asset level, not the highest
                ' port code.
                If readValue >= 571 And readValue <= 579 Then
                    codeValue = readValue - 570
                    codeValue += 10

                    If hexAssetLevel(hexX, hexY) < readValue - 569 Then
                        hexAssetLevel(hexX, hexY) = readValue - 569
                        hexAssetId(hexX, hexY) = assetId
                    End If
                End If

                ' Each hex keeps the highest port code among all assets on it, whatever order the
                ' rows come in.
                If codeValue > hexPortLevel(hexX, hexY) AndAlso hexPortLevel(hexX, hexY) < codeValue Then
                    hexPortLevel(hexX, hexY) = codeValue
                End If
            End If
        Next

        ''''''''''''
        '
        'Add port level for contract LIS
        '
        '''''''''''''

        For hexX = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For hexY = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                ' Any contract weight makes the hex count as a port of level 0 or more, and then
                ' adds 1, 2 or 3 depending on the total weight. For example, a hex with no asset
                ' (-2) and weight 5 becomes 1, and a hex with code 12 and weight 1200 becomes 14.
                ' hexX and hexY serve here as loop counters.
                If contractMatrix.Value(hexX, hexY) > 0 Then
                    hexPortLevel(hexX, hexY) = Math.Max(hexPortLevel(hexX, hexY), 0)

                    If contractMatrix.Value(hexX, hexY) > 5000 Then
                        hexPortLevel(hexX, hexY) += 3
                    ElseIf contractMatrix.Value(hexX, hexY) > 1000 Then
                        hexPortLevel(hexX, hexY) += 2
                    Else
                        hexPortLevel(hexX, hexY) += 1
                    End If
                End If
            Next
        Next

        '//////////////////////////////////////////////////////////////////////////
        '
        'Calculate and install coastal zone
        '
        '//////////////////////////////////////////////////////////////////////////

        zonesVarSlot = DrawMod.TGame.Data.FindLibVar("zones", "SE_Data")
        coastalMatrix = New AIMatrix()

        ' zoneMatrix is filled again from the zones variable before the coastal scan, which treats
        ' a value of 0 as no zone.
        For x = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For y = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                zoneMatrix.Value(x, y) = DrawMod.TGame.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonesVarSlot)
            Next
        Next

        ' A land hex counts as coastal when at least one of its six neighbours is on the map, is
        ' sea, and lies in a zone. Sea without a zone does not make a coast.
        For x = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For y = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                If Not DrawMod.TGame.HandyFunctionsObj.IsHexSea(x, y, 0) Then
                    For j = 1 To 6
                        neighbour = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, j)
                        If neighbour.onmap AndAlso zoneMatrix.Value(neighbour.x, neighbour.y) > 0 AndAlso DrawMod.TGame.HandyFunctionsObj.IsHexSea(neighbour.x, neighbour.y, 0) Then
                            coastalMatrix.Value(x, y) = 1
                        End If
                    Next
                End If
            Next
        Next

        ' ownZones collects the sea zones that touch our coast. islandTraders records, for each
        ' island, the trader zone (data 1) of every zoned sea hex next to any of its coastal
        ' hexes, whoever owns the hex. A zone's trader zone is read from column 1 of
        ' slotTraderZones at that zone's row.
        ownZones = New SimpleList()
        islandTraders = New SimpleList()
        tradeCoast = New AIMatrix(DrawMod.TGame.DC2AIObj)

        For x = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For y = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                If coastalMatrix.Value(x, y) > 0 Then
                    ' Every coastal hex we own is trade coast. Only this branch adds to ownZones,
                    ' so ourTraderZones below reflects our own coast alone.
                    If data.MapObj(0).HexObj(x, y).Regime = data.Turn Then
                        tradeCoast.Value(x, y) = 1
                        For j = 1 To 6
                            neighbour2 = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, j)
                            If neighbour2.onmap AndAlso ai.game.HandyFunctionsObj.IsHexSea(neighbour2.x, neighbour2.y, 0) Then
                                tmp1 = zoneMatrix.Value(neighbour2.x, neighbour2.y)
                                If tmp1 > 0 Then
                                    ownZones.AddWeight(tmp1, 1, 0, 0, 0, 0, 0, True, False, False)
                                    tmp3 = iMap.Value(x, y)
                                    tmp5 = CInt(Val(data.StringListObj(slotTraderZones).GetData(0, tmp1, 1)))
                                    If tmp5 > 0 Then
                                        islandTraders.AddWeight(tmp3, 1, tmp5, 0, 0, 0, 0, True, True, False)
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' Foreign coastal hexes add to islandTraders only. They add nothing to
                        ' ownZones and do not get the trade-coast mark at this point.
                        For j = 1 To 6
                            neighbour2 = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, j)
                            If neighbour2.onmap AndAlso ai.game.HandyFunctionsObj.IsHexSea(neighbour2.x, neighbour2.y, 0) Then
                                tmp1 = zoneMatrix.Value(neighbour2.x, neighbour2.y)
                                If tmp1 > 0 Then
                                    tmp3 = iMap.Value(x, y)
                                    tmp5 = CInt(Val(data.StringListObj(slotTraderZones).GetData(0, tmp1, 1)))
                                    If tmp5 > 0 Then
                                        islandTraders.AddWeight(tmp3, 1, tmp5, 0, 0, 0, 0, True, True, False)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Next

        ' ourTraderZones lists the trader zones reached through the sea zones along our coast. A
        ' zone whose trader id is 0 or less is left out.
        ourTraderZones = New SimpleList()

        For i = 0 To ownZones.Counter
            tmp1 = CInt(Val(data.StringListObj(slotTraderZones).GetData(0, ownZones.Id(i), 1)))
            If tmp1 > 0 Then
                ourTraderZones.AddWeight(tmp1, 1, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next

        ' A foreign coastal hex joins tradeCoast when a neighbouring sea zone belongs to one of
        ' our trader zones. tradeCoast thus ends up as our own coast plus the foreign coast we can
        ' reach through our trader zones.
        For x = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For y = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                If coastalMatrix.Value(x, y) > 0 AndAlso data.MapObj(0).HexObj(x, y).Regime <> data.Turn Then
                    For j = 1 To 6
                        neighbour2 = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, j)
                        If neighbour2.onmap AndAlso ai.game.HandyFunctionsObj.IsHexSea(neighbour2.x, neighbour2.y, 0) Then
                            tmp1 = zoneMatrix.Value(neighbour2.x, neighbour2.y)
                            If tmp1 > 0 Then
                                tmp3 = iMap.Value(x, y)
                                tmp5 = CInt(Val(data.StringListObj(slotTraderZones).GetData(0, tmp1, 1)))
                                If tmp5 > 0 AndAlso ourTraderZones.FindNr(tmp5, -1, -1, -1, -1, -1) > -1 Then
                                    tradeCoast.Value(x, y) = 1
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        '//////////////////////////////////////////////////////////////////
        '
        ' Island landing hexes, regime shares and enemy power at war islands
        '
        '//////////////////////////////////////////////////////////////////

        ReDim islandWarPower(islandTotal)
        ' islandRegimeShare first counts coastal hexes per island and owner regime, and is turned
        ' into percentages further down. islandWarPower sums the enemy unit power on coastal hexes
        ' whose owner we are at war with.
        ReDim islandRegimeShare(islandTotal, data.RegimeCounter)

        ' Picks each island's landing hex by scoring every coastal island hex and keeping the best
        ' one. The score starts from the hex's port level and gets large bonuses by ownership and
        ' trade reach. Ties keep the first hex scanned (lower x, then lower y), because only a
        ' strictly higher score replaces the stored one.
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If iMap.Value(x, y) > 0 And coastalMatrix.Value(x, y) > 0 Then
                    If data.MapObj(0).HexObj(x, y).Regime > -1 Then
                        islandRegimeShare(iMap.Value(x, y), data.MapObj(0).HexObj(x, y).Regime) += 1
                    End If

                    tmp1 = ai.game.Data.MapObj(0).HexObj(x, y).Regime
                    ' tmp2 starts as the hex's port level, which is -2 for a hex with no assets
                    ' and no contracts.
                    tmp2 = hexPortLevel(x, y)

                    ' Foreign trade-coast hex whose owner is above 0. The score gets +1, minus the
                    ' TempUnitPower of the units there, then +1000, or +2000 when the island is
                    ' not in iFriendly and the owner's relation to us is 0. Example: no port (-2),
                    ' one unit of power 5, a non-friendly island and relation 0 give -2+1-5+2000 =
                    ' 1994.
                    If Not (tmp1 = ai.game.Data.Turn) And tradeCoast.Value(x, y) = 1 And tmp1 > 0 Then
                        tmp2 += 1

                        If data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                            For k = 0 To data.MapObj(0).HexObj(x, y).UnitCounter
                                tmp2 -= data.UnitObj(data.MapObj(0).HexObj(x, y).UnitList(k)).TempUnitPower
                            Next
                        End If

                        ' In this branch tradeCoast is always 1, so an island in iFriendly gets a
                        ' single +1000 through the ElseIf.
                        If iFriendly.FindNr(iMap.Value(x, y), -1, -1, -1, -1, -1) = -1 Then
                            tmp2 += 1000
                            If data.RegimeObj(tmp1).RegimeRel(data.Turn) = 0 Then
                                tmp2 += 1000
                            End If
                        ElseIf tradeCoast.Value(x, y) = 1 Then
                            tmp2 += 1000
                        End If

                        ' A foreign hex can win the landing spot but records no real port.
                        ' islandrealPortAssetId is reset to 0 and islandrealPortLevel keeps its
                        ' old value.
                        If tmp2 > islandPortLevel(iMap.Value(x, y)) Then
                            islandX(iMap.Value(x, y)) = x
                            islandY(iMap.Value(x, y)) = y
                            islandPortLevel(iMap.Value(x, y)) = tmp2
                            islandrealPortAssetId(iMap.Value(x, y)) = 0
                        End If

                        ' A relation of 0 from us to the owner marks the island as at war and adds
                        ' the power of the units on this hex to islandWarPower. Units on hexes of
                        ' regimes 0 and 1 count for a quarter.
                        If coastalMatrix.Value(x, y) > 0 And ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(tmp1) = 0 Then
                            islandAtWar(iMap.Value(x, y)) = True

                            If ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                                For j = 0 To ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                    tmp3 = ai.game.HandyFunctionsObj.GetPowerPtsAbsolute(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(j), False, True)
                                    If ai.game.Data.MapObj(0).HexObj(x, y).Regime < 2 Then
                                        tmp3 = CInt(tmp3 / 4)
                                    End If
                                    islandWarPower(iMap.Value(x, y)) += tmp3
                                Next
                            End If
                        End If

                    ElseIf tmp1 = ai.game.Data.Turn Then
                        ' Own hex: +100, plus another +1000 because every coastal hex we own is
                        ' trade coast. For example, a hex with port code 12 scores 1112. Only own
                        ' hexes set islandrealPortLevel and the real asset id.
                        tmp2 += 100

                        If tradeCoast.Value(x, y) = 1 Then
                            tmp2 += 1000
                        End If

                        If tmp2 > islandPortLevel(iMap.Value(x, y)) Then
                            islandX(iMap.Value(x, y)) = x
                            islandY(iMap.Value(x, y)) = y
                            islandPortLevel(iMap.Value(x, y)) = tmp2
                            islandrealPortLevel(iMap.Value(x, y)) = tmp2
                            islandrealPortAssetId(iMap.Value(x, y)) = hexAssetId(x, y)
                        End If

                    Else
                        ' Remaining coastal hexes are unowned, owned by regime 0, or foreign
                        ' without trade reach. The score gets +1 minus unit power, and +200 when
                        ' the owner's relation to us is 1.
                        tmp2 += 1

                        If data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                            For k = 0 To data.MapObj(0).HexObj(x, y).UnitCounter
                                tmp2 -= data.UnitObj(data.MapObj(0).HexObj(x, y).UnitList(k)).TempUnitPower
                            Next
                        End If

                        If tmp1 > -1 AndAlso data.RegimeObj(tmp1).RegimeRel(data.Turn) = 1 Then
                            tmp2 += 200
                        End If

                        If tmp2 > islandPortLevel(iMap.Value(x, y)) Then
                            islandX(iMap.Value(x, y)) = x
                            islandY(iMap.Value(x, y)) = y
                            islandPortLevel(iMap.Value(x, y)) = tmp2
                            islandrealPortAssetId(iMap.Value(x, y)) = 0
                        End If

                        ' AndAlso stops before RegimeRel is read for unowned hexes, whose regime
                        ' is -1.
                        If coastalMatrix.Value(x, y) > 0 AndAlso tmp1 > -1 AndAlso ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(tmp1) = 0 Then
                            islandAtWar(iMap.Value(x, y)) = True

                            If ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                                For j = 0 To ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                    tmp3 = ai.game.HandyFunctionsObj.GetPowerPtsAbsolute(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(j), False, True)
                                    If ai.game.Data.MapObj(0).HexObj(x, y).Regime < 2 Then
                                        tmp3 = CInt(tmp3 / 4)
                                    End If
                                    islandWarPower(iMap.Value(x, y)) += tmp3
                                Next
                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' Turns coastal hex counts into whole percentages per regime, skipping regime 0. For
        ' example, 6 hexes of regime 3 and 2 of regime 4 give 75 and 25, and 1 hex out of 3 gives
        ' 33. Only coastal hexes count, not the island's interior.
        For i = 1 To islandTotal
            tmp1 = 0
            For j = 1 To data.RegimeCounter
                If islandRegimeShare(i, j) > 0 Then
                    tmp1 += islandRegimeShare(i, j)
                End If
            Next
            For j = 1 To data.RegimeCounter
                If islandRegimeShare(i, j) > 0 Then
                    tmp2 = CInt(100 * islandRegimeShare(i, j) / tmp1)
                    islandRegimeShare(i, j) = tmp2
                End If
            Next
        Next

        ' On round 1 every own unit's navigation and temporary port targets are cleared, so no
        ' target set before the first round carries into the analysis.
        If ai.game.Data.Round = 1 Then
            For i = 0 To ai.game.Data.UnitCounter
                If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn Then
                    ai.game.Data.UnitObj(i).AINavtargetX = -1
                    ai.game.Data.UnitObj(i).AINavtargetY = -1
                    ai.game.Data.UnitObj(i).AITempPortX = -1
                    ai.game.Data.UnitObj(i).AITempPortY = -1
                End If
            Next
        End If

        ai.AddLog("")
        ai.AddLog("ISLANDS XY")

        For i = 1 To islandTotal
            ai.AddLog("Island #" & i.ToString & " = " & islandX(i).ToString & "," & islandY(i).ToString & " (portLevel=" & islandPortLevel(i).ToString & ")")
        Next

        ai.AddLog("")

        For i = 0 To ai.game.Data.UnitCounter
            If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn And ai.game.Data.UnitObj(i).AINavtargetX > -1 Then
                tmp1 = iMap.Value(ai.game.Data.UnitObj(i).AINavtargetX, ai.game.Data.UnitObj(i).AINavtargetY)

                ' A unit heading to another island keeps its destination island but is pointed at
                ' this turn's landing hex, which can move between turns as ownership, units and
                ' port levels change. PreDef units, units whose target is on the island they stand
                ' on, and units already aimed at the landing hex are left as they are.
                If tmp1 > 0 And ai.game.Data.UnitObj(i).PreDef = -1 AndAlso tmp1 <> iMap.Value(ai.game.Data.UnitObj(i).X, ai.game.Data.UnitObj(i).Y) AndAlso Not (islandX(tmp1) = ai.game.Data.UnitObj(i).AINavtargetX And islandY(tmp1) = ai.game.Data.UnitObj(i).AINavtargetY) AndAlso ai.game.Data.UnitObj(i).PreDef = -1 Then
                    If iMap.Value(ai.game.Data.UnitObj(i).AINavtargetX, ai.game.Data.UnitObj(i).AINavtargetY) = tmp1 Then
                        ai.game.Data.UnitObj(i).AINavtargetX = islandX(tmp1)
                        ai.game.Data.UnitObj(i).AINavtargetY = islandY(tmp1)

                        ai.AddLog(data.UnitObj(i).Name & " has its old navTargetXY  set to new Island coord")
                    Else
                        ai.game.Data.UnitObj(i).AINavtargetX = -1
                        ai.game.Data.UnitObj(i).AINavtargetY = -1
                        ai.game.Data.UnitObj(i).AITempPortX = -1
                        ai.game.Data.UnitObj(i).AITempPortY = -1

                        ai.AddLog(data.UnitObj(i).Name & " has its old navTargetXY  set to nothing (because not set to best island coord)")
                    End If
                End If
            End If
        Next

        ' unitPower holds, per unit index, the power of each free own unit (no target, PreDef -1),
        ' and that power is also added to the entry of the unit's HQ. For example, a free HQ of 20
        ' with free subordinates of 15 and 10 gets 45. Units that already had a target at this
        ' point keep 0, and only one HQ level is summed.
        ReDim unitPower(ai.game.Data.UnitCounter)

        For i = 0 To ai.game.Data.UnitCounter
            If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn AndAlso (ai.game.Data.UnitObj(i).PreDef = -1 And ai.game.Data.UnitObj(i).AINavtargetX < 0) Then
                tmp1 = ai.game.HandyFunctionsObj.GetPowerPtsAbsolute(i, True, True)
                tmp2 = ai.game.Data.UnitObj(i).HQ

                unitPower(i) += tmp1

                If tmp2 > -1 Then
                    unitPower(tmp2) += tmp1
                End If
            End If
        Next

        ' A target on the unit's own island, or on a hex that is not an island (iMap below 1), is
        ' cleared together with the temporary port. Such units then count as free in the steps
        ' below.
        For i = 0 To ai.game.Data.UnitCounter
            If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn AndAlso (ai.game.Data.UnitObj(i).AINavtargetX > -1 And ai.game.Data.UnitObj(i).AINavtargetY > -1) AndAlso ai.game.Data.UnitObj(i).PreDef = -1 AndAlso (iMap.Value(ai.game.Data.UnitObj(i).AINavtargetX, ai.game.Data.UnitObj(i).AINavtargetY) = iMap.Value(ai.game.Data.UnitObj(i).X, ai.game.Data.UnitObj(i).Y) Or iMap.Value(ai.game.Data.UnitObj(i).AINavtargetX, ai.game.Data.UnitObj(i).AINavtargetY) < 1) Then
                ai.game.Data.UnitObj(i).AINavtargetX = -1
                ai.game.Data.UnitObj(i).AINavtargetY = -1

                ai.game.Data.UnitObj(i).AITempPortX = -1
                ai.game.Data.UnitObj(i).AITempPortY = -1
            End If
        Next

        '//////////////////////////////////////////////////////////////////
        '
        ' Regime types and relations towards us
        '
        '//////////////////////////////////////////////////////////////////

        ReDim regimeType(ai.game.Data.RegimeCounter + 10)
        ReDim regimeRelation(ai.game.Data.RegimeCounter + 10)

        ' Regimes 0 and 1 are skipped and keep type 0 and relation 0, so hexes they own fall into
        ' the type-0 branch of the enemy count. regimeRelation takes the lower of the stored
        ' relation and aiIntention between our regime id and theirs; for example, 40 and 15 give
        ' 15.
        For i = 2 To ai.game.Data.RegimeCounter
            tmp1 = CInt(Val(ai.game.Data.StringListObj(slotRegimes).GetData(0, ai.game.Data.RegimeObj(i).id, 1)))
            regimeType(i) = tmp1

            tmp3 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(i).id, 2, "relation", 3)))
            tmp4 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(i).id, 2, "aiIntention", 3)))

            If tmp4 < tmp3 Then
                tmp3 = tmp4
            End If

            regimeRelation(i) = tmp3
        Next

        friendlyTroops = New SimpleList()
        enemyTroops = New SimpleList()
        otherTroops = New SimpleList()
        enemyThreat = New SimpleList()
        shippingQueue = New SimpleList()
        enemyUnitCount = New SimpleList()
        transitTroops = New SimpleList()
        garrisonNeed = New SimpleList()

        totalPower = 0
        totalFriendly = 0
        totalThreat = 0
        totalOther = 0
        landHexCount = 0
        totalIslandWeight = 0

        ' totalIslandWeight sums the iAll weights and landHexCount counts the hexes that have an
        ' island id. Both serve as divisors for the per-hex averages further down.
        For i = 0 To iAll.Counter
            totalIslandWeight += iAll.Weight(i)
        Next

        For x = 0 To ai.game.Data.MapObj(0).MapWidth
            For y = 0 To ai.game.Data.MapObj(0).MapHeight
                If iMap.Value(x, y) > 0 Then
                    landHexCount += 1
                End If
            Next
        Next

        '//////////////////////////////////////////////////////////////////
        '
        ' Count friendly, transit and enemy troops per island
        '
        '//////////////////////////////////////////////////////////////////

        For x = 0 To ai.game.Data.MapObj(0).MapWidth
            For y = 0 To ai.game.Data.MapObj(0).MapHeight
                If iMap.Value(x, y) > 0 Then
                    ' Each unit on an island hex is counted once: either as one of our units in
                    ' transit (it has a target), or, by the owner of the hex, as friendly or
                    ' other. Units at sea are not counted.
                    For i = 0 To ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter
                        ' Own units with a target add their power to transitTroops under the
                        ' island they stand on, and to totalPower and totalFriendly. The unit, or
                        ' the HQ it belongs to, may also enter shippingQueue with its power and
                        ' its target island (data 1).
                        If ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i)).AINavtargetX > -1 And ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i)).Regime = ai.game.Data.Turn Then
                            tmp1 = ai.game.HandyFunctionsObj.GetPowerPtsAbsolute(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i), True, True)
                            tmp2 = iMap.Value(ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i)).AINavtargetX, ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i)).AINavtargetY)
                            tmp3 = ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i)

                            If tmp2 > 0 And tmp3 > -1 Then
                                ' An HQ that has a target forms its own group; any other unit is
                                ' grouped under its HQ.
                                If data.UnitObj(tmp3).IsHQ Then
                                    hqNr = tmp3
                                Else
                                    hqNr = data.UnitObj(tmp3).HQ
                                End If

                                ' A subordinate of an HQ whose historical type is 8 is queued on
                                ' its own, not through that HQ.
                                If hqNr > -1 AndAlso data.HistoricalUnitObj(data.UnitObj(hqNr).Historical).Type = 8 AndAlso Not data.UnitObj(tmp3).IsHQ Then
                                    hqNr = -1
                                End If

                                ' The HQ is queued only when none of its own non-PreDef
                                ' subordinates is still free or already standing on the target
                                ' island; otherwise the group is treated as staying. A unit
                                ' without an HQ is queued by itself when it is not yet on its
                                ' target island.
                                If hqNr > -1 Then
                                    hqStays = False

                                    For j = 0 To data.UnitCounter
                                        If data.UnitObj(j).HQ = hqNr And data.UnitObj(j).Regime = data.Turn And data.UnitObj(j).PreDef = -1 Then
                                            If data.UnitObj(j).AINavtargetX < 0 Then
                                                hqStays = True
                                            ElseIf iMap.Value(data.UnitObj(j).X, data.UnitObj(j).Y) = tmp2 Then
                                                hqStays = True
                                            End If
                                        End If
                                    Next

                                    If Not hqStays Then
                                        shippingQueue.AddWeight(hqNr, tmp1, tmp2, 0, 0, 0, 0, True, False, False)
                                    End If
                                ElseIf iMap.Value(data.UnitObj(tmp3).X, data.UnitObj(tmp3).Y) <> tmp2 Then
                                    shippingQueue.AddWeight(tmp3, tmp1, tmp2, 0, 0, 0, 0, True, False, False)
                                End If
                            End If

                            transitTroops.AddWeight(iMap.Value(x, y), tmp1, 0, 0, 0, 0, 0, True, False, False)
                            totalPower += tmp1
                            totalFriendly += tmp1

                        ElseIf ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i)).AINavtargetX < 1 Or Not (ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i)).Regime = ai.game.Data.Turn) Then
                            ' Units without a target, and all foreign units, are classified by the
                            ' owner of the hex they stand on, not by their own regime. On our
                            ' hexes they add to friendlyTroops. Elsewhere they add to otherTroops,
                            ' and then to enemyTroops according to the owner's regimeType.
                            tmp1 = ai.game.HandyFunctionsObj.GetPowerPtsAbsolute(ai.game.Data.MapObj(0).HexObj(x, y).UnitList(i), True, True)
                            totalPower += tmp1
                            tmp2 = ai.game.Data.MapObj(0).HexObj(x, y).Regime

                            If tmp2 = ai.game.Data.Turn Then
                                friendlyTroops.AddWeight(iMap.Value(x, y), tmp1, 0, 0, 0, 0, 0, True, False, False)
                                totalFriendly += tmp1
                            Else
                                otherTroops.AddWeight(iMap.Value(x, y), tmp1, 0, 0, 0, 0, 0, True, False, False)
                                totalOther += tmp1

                                ' Owner of type 2 or 3 at relation 0: the power is shrunk by
                                ' island size, blended back toward the full value by the owner's
                                ' coastal share, then multiplied by 1.5. Example: power 40 on a
                                ' size-600 island (×0.4 = 16) with a 25% share gives
                                ' (40×25+16×75)/100 = 22, stored as 33.
                                If regimeType(tmp2) = 2 Or regimeType(tmp2) = 3 Then
                                    If ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(tmp2) = 0 Then
                                        islandSize1 = iAll.FindData(iMap.Value(x, y), 1)
                                        tmp4 = tmp1

                                        If islandSize1 >= 5000 Then
                                            tmp1 = CInt(tmp1 * 0.1)
                                        ElseIf islandSize1 >= 4000 Then
                                            tmp1 = CInt(tmp1 * 0.15)
                                        ElseIf islandSize1 >= 3000 Then
                                            tmp1 = CInt(tmp1 * 0.2)
                                        ElseIf islandSize1 >= 2000 Then
                                            tmp1 = CInt(tmp1 * 0.25)
                                        ElseIf islandSize1 >= 1500 Then
                                            tmp1 = CInt(tmp1 * 0.3)
                                        ElseIf islandSize1 >= 900 Then
                                            tmp1 = CInt(tmp1 * 0.35)
                                        ElseIf islandSize1 >= 500 Then
                                            tmp1 = CInt(tmp1 * 0.4)
                                        ElseIf islandSize1 >= 250 Then
                                            tmp1 = CInt(tmp1 * 0.5)
                                        ElseIf islandSize1 >= 170 Then
                                            tmp1 = CInt(tmp1 * 0.65)
                                        ElseIf islandSize1 >= 100 Then
                                            tmp1 = CInt(tmp1 * 0.8)
                                        ElseIf islandSize1 >= 50 Then
                                            tmp1 = CInt(tmp1 * 0.95)
                                        End If

                                        tmp5 = islandRegimeShare(iMap.Value(x, y), tmp2)
                                        tmp1 = CInt((tmp4 * tmp5 + tmp1 * (100 - tmp5)) / 100)

                                        enemyTroops.AddWeight(iMap.Value(x, y), CInt(tmp1 * 1.5), 0, 0, 0, 0, 0, True, False, False)
                                        enemyUnitCount.AddWeight(iMap.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                                    Else
                                        ' Not at war: the power is first cut by relation (below 20
                                        ' it is unchanged; at 80 and above it drops to a fifth)
                                        ' and then by island size. Example: 50 at relation 50
                                        ' becomes 30, then ×0.25 on a size-300 island gives 7.5,
                                        ' which CInt rounds to 8.
                                        If regimeRelation(tmp2) < 10 Then
                                            tmp1 *= 1
                                        ElseIf regimeRelation(tmp2) < 20 Then
                                            tmp1 *= 1
                                        ElseIf regimeRelation(tmp2) < 35 Then
                                            tmp1 = CInt(tmp1 * 0.8)
                                        ElseIf regimeRelation(tmp2) < 60 Then
                                            tmp1 = CInt(tmp1 * 0.6)
                                        ElseIf regimeRelation(tmp2) < 80 Then
                                            tmp1 = CInt(tmp1 * 0.4)
                                        Else
                                            tmp1 = CInt(tmp1 * 0.2)
                                        End If

                                        islandSize2 = iAll.FindData(iMap.Value(x, y), 1)

                                        If islandSize2 >= 5000 Then
                                            tmp1 = CInt(tmp1 * 0.02)
                                        ElseIf islandSize2 >= 4000 Then
                                            tmp1 = CInt(tmp1 * 0.04)
                                        ElseIf islandSize2 >= 3000 Then
                                            tmp1 = CInt(tmp1 * 0.06)
                                        ElseIf islandSize2 >= 2000 Then
                                            tmp1 = CInt(tmp1 * 0.08)
                                        ElseIf islandSize2 >= 1500 Then
                                            tmp1 = CInt(tmp1 * 0.1)
                                        ElseIf islandSize2 >= 900 Then
                                            tmp1 = CInt(tmp1 * 0.15)
                                        ElseIf islandSize2 >= 500 Then
                                            tmp1 = CInt(tmp1 * 0.2)
                                        ElseIf islandSize2 >= 250 Then
                                            tmp1 = CInt(tmp1 * 0.25)
                                        ElseIf islandSize2 >= 170 Then
                                            tmp1 = CInt(tmp1 * 0.33)
                                        ElseIf islandSize2 >= 100 Then
                                            tmp1 = CInt(tmp1 * 0.5)
                                        ElseIf islandSize2 >= 50 Then
                                            tmp1 = CInt(tmp1 * 0.66)
                                        End If

                                        enemyTroops.AddWeight(iMap.Value(x, y), tmp1, 0, 0, 0, 0, 0, True, False, False)
                                        enemyUnitCount.AddWeight(iMap.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If

                                    ' Setting tmp1 to 0 keeps owners of type 2 and 3 out of
                                    ' enemyThreat below; their power only reaches enemyTroops.
                                    tmp1 = 0

                                ElseIf regimeType(tmp2) > 3 Or regimeType(tmp2) = 0 Then
                                    ' Owners of type 0 or above 3, including regimes 0 and 1, add
                                    ' a tenth of the power to enemyTroops and add no unit count.
                                    ' tmp1 ends at 0, so they contribute nothing to enemyThreat.
                                    enemyTroops.AddWeight(iMap.Value(x, y), CInt(tmp1 / 10), 0, 0, 0, 0, 0, True, False, False)
                                    tmp1 = CInt(tmp1 * 0.25)

                                    islandSize3 = iAll.FindData(iMap.Value(x, y), 1)

                                    If islandSize3 >= 5000 Then
                                        tmp1 = CInt(tmp1 * 0.02)
                                    ElseIf islandSize3 >= 4000 Then
                                        tmp1 = CInt(tmp1 * 0.04)
                                    ElseIf islandSize3 >= 3000 Then
                                        tmp1 = CInt(tmp1 * 0.06)
                                    ElseIf islandSize3 >= 2000 Then
                                        tmp1 = CInt(tmp1 * 0.08)
                                    ElseIf islandSize3 >= 1500 Then
                                        tmp1 = CInt(tmp1 * 0.1)
                                    ElseIf islandSize3 >= 900 Then
                                        tmp1 = CInt(tmp1 * 0.15)
                                    ElseIf islandSize3 >= 500 Then
                                        tmp1 = CInt(tmp1 * 0.2)
                                    ElseIf islandSize3 >= 250 Then
                                        tmp1 = CInt(tmp1 * 0.25)
                                    ElseIf islandSize3 >= 170 Then
                                        tmp1 = CInt(tmp1 * 0.33)
                                    ElseIf islandSize3 >= 100 Then
                                        tmp1 = CInt(tmp1 * 0.5)
                                    ElseIf islandSize3 >= 50 Then
                                        tmp1 = CInt(tmp1 * 0.66)
                                    End If

                                    tmp1 = 0

                                Else
                                    ' Any other type gets the same size-then-share blend as above,
                                    ' with its own factor table, then ×1.5 at relation 0 or ×0.5
                                    ' otherwise. Only this branch leaves tmp1 above 0 for
                                    ' enemyThreat.
                                    If ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(tmp2) = 0 Then
                                        tmp4 = tmp1
                                        islandSize4 = iAll.FindData(iMap.Value(x, y), 1)

                                        If islandSize4 >= 5000 Then
                                            tmp1 = CInt(tmp1 * 0.05)
                                        ElseIf islandSize4 >= 4000 Then
                                            tmp1 = CInt(tmp1 * 0.07)
                                        ElseIf islandSize4 >= 3000 Then
                                            tmp1 = CInt(tmp1 * 0.1)
                                        ElseIf islandSize4 >= 2000 Then
                                            tmp1 = CInt(tmp1 * 0.18)
                                        ElseIf islandSize4 >= 1500 Then
                                            tmp1 = CInt(tmp1 * 0.25)
                                        ElseIf islandSize4 >= 900 Then
                                            tmp1 = CInt(tmp1 * 0.33)
                                        ElseIf islandSize4 >= 500 Then
                                            tmp1 = CInt(tmp1 * 0.4)
                                        ElseIf islandSize4 >= 250 Then
                                            tmp1 = CInt(tmp1 * 0.5)
                                        ElseIf islandSize4 >= 170 Then
                                            tmp1 = CInt(tmp1 * 0.65)
                                        ElseIf islandSize4 >= 100 Then
                                            tmp1 = CInt(tmp1 * 0.8)
                                        ElseIf islandSize4 >= 50 Then
                                            tmp1 = CInt(tmp1 * 0.95)
                                        End If

                                        tmp5 = islandRegimeShare(iMap.Value(x, y), tmp2)
                                        tmp1 = CInt((tmp4 * tmp5 + tmp1 * (100 - tmp5)) / 100)
                                        tmp1 = CInt(tmp1 * 1.5)
                                    Else
                                        tmp4 = tmp1
                                        islandSize5 = iAll.FindData(iMap.Value(x, y), 1)

                                        If islandSize5 >= 5000 Then
                                            tmp1 = CInt(tmp1 * 0.05)
                                        ElseIf islandSize5 >= 4000 Then
                                            tmp1 = CInt(tmp1 * 0.07)
                                        ElseIf islandSize5 >= 3000 Then
                                            tmp1 = CInt(tmp1 * 0.1)
                                        ElseIf islandSize5 >= 2000 Then
                                            tmp1 = CInt(tmp1 * 0.18)
                                        ElseIf islandSize5 >= 1500 Then
                                            tmp1 = CInt(tmp1 * 0.25)
                                        ElseIf islandSize5 >= 900 Then
                                            tmp1 = CInt(tmp1 * 0.33)
                                        ElseIf islandSize5 >= 500 Then
                                            tmp1 = CInt(tmp1 * 0.4)
                                        ElseIf islandSize5 >= 250 Then
                                            tmp1 = CInt(tmp1 * 0.5)
                                        ElseIf islandSize5 >= 170 Then
                                            tmp1 = CInt(tmp1 * 0.65)
                                        ElseIf islandSize5 >= 100 Then
                                            tmp1 = CInt(tmp1 * 0.8)
                                        ElseIf islandSize5 >= 50 Then
                                            tmp1 = CInt(tmp1 * 0.95)
                                        End If

                                        tmp5 = islandRegimeShare(iMap.Value(x, y), tmp2)
                                        tmp1 = CInt((tmp4 * tmp5 + tmp1 * (100 - tmp5)) / 100)
                                        tmp1 = CInt(tmp1 * 0.5)
                                    End If

                                    enemyTroops.AddWeight(iMap.Value(x, y), tmp1, 0, 0, 0, 0, 0, True, False, False)
                                    enemyUnitCount.AddWeight(iMap.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                                End If

                                ' Threat falls off with distance from our territory. It counts in
                                ' full up to distance 10, then as value×10/distance, and hexes at
                                ' distance 99 or more add nothing. For example, 30 at distance 25
                                ' gives 12.
                                If ownDistance.Value(x, y) < 99 And tmp1 > 0 Then
                                    tmp1 = CInt(tmp1 * 10 / Math.Max(10, ownDistance.Value(x, y)))
                                    totalThreat += tmp1
                                    enemyThreat.AddWeight(iMap.Value(x, y), tmp1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' Scales up the threat on contested islands when our troops there are outnumbered, as long
        ' as our presence there or the island itself is large. The percentages are taken of all
        ' land hexes, of all friendly power (transit included) and of all other power.
        If totalPower > 0 And totalThreat > 0 And totalFriendly > 0 And landHexCount > 0 And friendlyTroops.Counter > -1 Then
            For i = 1 To islandTotal
                sizeHere = iAll.FindData(i, 1)
                friendlyHere = friendlyTroops.FindWeight(i, -1, -1, -1, -1, -1) + transitTroops.FindWeight(i, -1, -1, -1, -1, -1)
                otherHere = otherTroops.FindWeight(i, -1, -1, -1, -1, -1)
                sizePct = CInt(100 * sizeHere / landHexCount)
                friendlyPct = CInt(100 * friendlyHere / totalFriendly)
                otherPct = CInt(100 * otherHere / totalOther)

                If otherHere > 0 And friendlyHere > 0 And enemyThreat.FindNr(i, -1, -1, -1, -1, -1) > -1 AndAlso (friendlyPct >= 10 Or sizePct >= 30) Then
                    ' Other power is scaled up by its share of all other power above 33%. tmp1 is
                    ' then our power as a percentage of that scaled value.
                    otherHere = CInt(otherHere * Math.Max(1, otherPct / 33))
                    threatMod = 1.0F
                    ' threatMod is 1 + sizePct/20 × a factor, or sizePct/40 × a factor in the last
                    ' three tiers. The factor runs from 0.25 at a ratio of 500% or more up to 2.5
                    ' as our ratio falls, and at 1000% or more threatMod stays 1. The tiers below
                    ' 75% also require a large friendlyPct. Example: sizePct 40 with a ratio of
                    ' 75% gives 1 + 2×1.5 = 4.
                    tmp1 = CInt(100 * friendlyHere / otherHere)

                    If tmp1 >= 1000 Then
                        threatMod = 1.0F
                    ElseIf tmp1 >= 500 Then
                        threatMod += CSng(1 * (sizePct / 20 * 0.25))
                    ElseIf tmp1 >= 300 Then
                        threatMod += CSng(1 * (sizePct / 20 * 0.5))
                    ElseIf tmp1 >= 200 Then
                        threatMod += CSng(1 * (sizePct / 20 * 0.75))
                    ElseIf tmp1 >= 150 Then
                        threatMod += CSng(1 * (sizePct / 20 * 1))
                    ElseIf tmp1 >= 100 Then
                        threatMod += CSng(1 * (sizePct / 20 * 1.25))
                    ElseIf tmp1 >= 75 Then
                        threatMod += CSng(1 * (sizePct / 20 * 1.5))
                    ElseIf tmp1 >= 50 And friendlyPct > 20 Then
                        threatMod += CSng(1 * (sizePct / 20 * 1.75))
                    ElseIf tmp1 >= 25 And friendlyPct > 30 Then
                        threatMod += CSng(1 * (sizePct / 20 * 2))
                    ElseIf tmp1 >= 10 And friendlyPct > 40 Then
                        threatMod += CSng(1 * (sizePct / 20 * 2.25))
                    ElseIf friendlyPct > 50 Then
                        threatMod += CSng(1 * (sizePct / 20 * 2.5))
                    ElseIf tmp1 > 50 Then
                        threatMod += CSng(1 * (sizePct / 40 * 1.75))
                    ElseIf tmp1 > 25 Then
                        threatMod += CSng(1 * (sizePct / 40 * 2))
                    Else
                        threatMod += CSng(1 * (sizePct / 40 * 2.25))
                    End If

                    ' The multiplier is capped at friendlyPct/5 and never pushed below 1. With
                    ' friendlyPct 30 the cap is 6, so the 4 above stands; with friendlyPct 10 it
                    ' becomes 2.
                    If threatMod > CSng(friendlyPct / 5) Then
                        threatMod = Math.Max(1.0F, CSng(friendlyPct / 5))
                    End If

                    If threatMod <> 1.0F Then
                        tmp2 = enemyThreat.FindNr(i, -1, -1, -1, -1, -1)
                        enemyThreat.Weight(tmp2) = CInt(enemyThreat.Weight(tmp2) * threatMod)
                    End If
                End If
            Next
        End If

        ' enemyUnitCount gets one entry per enemy unit, not one per hex. The ratio is therefore
        ' entries per 100 of island size and can pass 100. Example: 12 entries on an island of
        ' size 4 give 300, which triples that island's enemy weight.
        For i = 0 To enemyUnitCount.Counter
            tmp1 = enemyUnitCount.Id(i)

            If tmp1 > 0 Then
                tmp2 = iAll.FindData(tmp1, 1)
                tmp3 = CInt(100 * enemyUnitCount.Weight(i) / tmp2)
                tmp4 = enemyTroops.FindNr(tmp1, -1, -1, -1, -1, -1)

                ' A ratio of 100 or less leaves the weight unchanged; above that the weight is
                ' multiplied by 2, 3, 4, 6, 8 or 10 as the ratio passes each threshold.
                If tmp4 > -1 And tmp3 > 100 Then
                    tmp5 = enemyTroops.Weight(tmp4)

                    If tmp3 > 1500 Then
                        tmp5 *= 10
                    ElseIf tmp3 > 900 Then
                        tmp5 *= 8
                    ElseIf tmp3 > 600 Then
                        tmp5 *= 6
                    ElseIf tmp3 > 300 Then
                        tmp5 *= 4
                    ElseIf tmp3 > 200 Then
                        tmp5 *= 3
                    ElseIf tmp3 > 100 Then
                        tmp5 *= 2
                    End If

                    enemyTroops.Weight(tmp4) = tmp5
                End If
            End If
        Next

        '//////////////////////////////////////////////////////////////////
        '
        ' Distances between islands
        '
        '//////////////////////////////////////////////////////////////////

        ReDim islandDistance(islandTotal, islandTotal)

        ' 999 means no measured distance. Rows are only filled for islands that hold friendly
        ' troops, so later reads take the shorter of the two directions.
        For i = 0 To islandTotal
            For j = 0 To islandTotal
                islandDistance(i, j) = 999
            Next
        Next

        ' For each island with friendly troops, values spread from all its hexes across the map up
        ' to 149. The smallest value reached on any hex of another island becomes the distance
        ' from this island to that one.
        For i = 0 To friendlyTroops.Counter
            fromIsland = friendlyTroops.Id(i)
            distMatrix = New AIMatrix(ai)
            distMatrix.SetAllValuesToWithMask(1, iMap, fromIsland)
            distMatrix.ExpandAndAddValueForAnyRegime(149, False, 9999, False)

            For x = 0 To ai.game.Data.MapObj(0).MapWidth
                For y = 0 To ai.game.Data.MapObj(0).MapHeight
                    If iMap.Value(x, y) > 0 AndAlso (Not (iMap.Value(x, y) = fromIsland) And distMatrix.Value(x, y) > 0) AndAlso distMatrix.Value(x, y) < islandDistance(fromIsland, iMap.Value(x, y)) Then
                        islandDistance(fromIsland, iMap.Value(x, y)) = distMatrix.Value(x, y)
                    End If
                Next
            Next
        Next

        ' Column 0 holds each island's size-weighted average distance to the other islands it
        ' reaches (distances 1 to 498). Example: 10 to an island of size 100 and 40 to one of size
        ' 300 give 13000/400 = 32.5, stored as 32. Island ids start at 1, which leaves column 0
        ' free, and islands without a filled row keep 999 there.
        For i = 1 To islandTotal
            tmp2 = 0
            tmp3 = 0

            For j = 1 To islandTotal
                If i <> j AndAlso (islandDistance(i, j) > 0 And islandDistance(i, j) < 499) Then
                    tmp1 = iAll.FindData(j, 1)
                    tmp2 += islandDistance(i, j) * tmp1
                    tmp3 += tmp1
                End If
            Next

            If tmp3 > 0 Then
                tmp2 = CInt(tmp2 / tmp3)
                islandDistance(i, 0) = tmp2
            End If
        Next

        ' avgPowerPerHex spreads all counted power over all island hexes and feeds the size term
        ' of the garrison need.
        avgIslandWeight = CInt(totalIslandWeight / landHexCount)
        avgPowerPerHex = CInt(totalPower / landHexCount)
        ' The starting 1000 is included once in the sum before dividing by the number of islands.
        ' For example, weights 300 and 500 give 1800/2 = 900. With no friendly islands the value
        ' stays 1000.
        avgFriendlyWeight = 1000

        For i = 0 To iFriendly.Counter
            avgFriendlyWeight += iFriendly.Weight(i)
        Next

        If iFriendly.Counter > -1 Then
            avgFriendlyWeight = CInt(avgFriendlyWeight / (iFriendly.Counter + 1))
        End If

        '//////////////////////////////////////////////////////////////////
        '
        ' Garrison need per friendly island
        '
        '//////////////////////////////////////////////////////////////////

        For i = 0 To iFriendly.Counter
            ' The garrison need of a friendly island starts from the enemy power on it. It then
            ' adds a quarter of the threat on attached islands whose parent (iAttach data 1) is
            ' this island, plus every island's threat scaled by its distance compared with this
            ' island's average distance.
            needValue = enemyTroops.FindWeight(iFriendly.Id(i), -1, -1, -1, -1, -1)
            friendlyOnIsland = friendlyTroops.FindWeight(iFriendly.Id(i), -1, -1, -1, -1, -1)
            islandId = iFriendly.Id(i)
            islandWeight = iFriendly.Weight(i)
            allWeight = iAll.FindWeight(islandId, -1, -1, -1, -1, -1)
            islandData1 = iFriendly.Data1(i)
            islandSizeVal = iAll.FindData(islandId, 1)

            For j = 0 To iAttach.Counter
                If iAttach.Data1(j) = islandId Then
                    tmp1 = iAttach.Id(j)
                    tmp2 = enemyThreat.FindWeight(tmp1, -1, -1, -1, -1, -1)
                    needValue += CInt(tmp2 / 4)
                End If
            Next

            For j = 0 To enemyThreat.Counter
                tmp1 = enemyThreat.Id(j)
                tmp2 = enemyThreat.FindWeight(tmp1, -1, -1, -1, -1, -1)

                ' Distance tiers, relative to column 0: under a third of the average counts in
                ' full, then 0.8, 0.6 and 0.4, and 0.2 beyond 1.33 times the average. Pairs never
                ' measured, the island with itself included, stay at 999 and so fall into the 0.2
                ' tier whenever the island's average is under 499.
                If islandDistance(islandId, tmp1) < islandDistance(islandId, 0) * 0.33 Then
                    needValue += tmp2 * 1
                ElseIf islandDistance(islandId, tmp1) < islandDistance(islandId, 0) * 0.66 Then
                    needValue += CInt(tmp2 * 0.8)
                ElseIf islandDistance(islandId, tmp1) < islandDistance(islandId, 0) Then
                    needValue += CInt(tmp2 * 0.6)
                ElseIf islandDistance(islandId, tmp1) < islandDistance(islandId, 0) * 1.33 Then
                    needValue += CInt(tmp2 * 0.4)
                Else
                    needValue += CInt(tmp2 * 0.2)
                End If
            Next

            ' Averages the need with the need divided by the square root of the number of threat
            ' entries. Example: 120 with four threat entries gives (120+60)/2 = 90.
            needValue = CInt((needValue + CInt(needValue / Math.Sqrt(enemyThreat.Counter + 1))) / 2)

            ' Adds a base term equal to iFriendly data 1 times the average power per hex, divided
            ' by 8. For example, data 40 at 2 power per hex adds 10.
            tmp3 = CInt(avgPowerPerHex * islandData1 / 8)
            needValue += tmp3

            ' When the landing hex has a location, the zone id at that hex selects a row of
            ' slotZones whose column 6 names a location. That location's HQ unit has historical
            ' variable 1025001, which is stored as islandStartEconomicLevel and rescales the need:
            ' 0 or less ÷12, 1 ÷4, 2 ×0.66, 3 or more ×1.5, never below 20. Islands without such
            ' an HQ keep level 0 from the ReDim.
            If data.MapObj(0).HexObj(islandX(islandId), islandY(islandId)).Location > -1 Then
                tmp7 = zoneMatrix.Value(islandX(islandId), islandY(islandId))

                If tmp7 > 0 Then
                    tmp5 = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp7, 6)))
                    tmp5 = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(tmp5)

                    If tmp5 > 0 Then
                        tmp5 = data.LocObj(tmp5).HQ

                        If tmp5 > -1 Then
                            tmp6 = data.UnitObj(tmp5).Historical
                            tmp8 = data.HistoricalUnitObj(tmp6).GiveHisVarValue(1025001)
                            islandStartEconomicLevel(islandId) = tmp8

                            If tmp8 <= 0 Then
                                needValue = Math.Max(20, CInt(needValue / 12))
                            ElseIf tmp8 <= 1 Then
                                needValue = Math.Max(20, CInt(needValue / 4))
                            ElseIf tmp8 >= 3 Then
                                needValue = Math.Max(20, CInt(needValue * 1.5))
                            ElseIf tmp8 >= 2 Then
                                needValue = Math.Max(20, CInt(needValue * 0.66))
                            End If
                        End If
                    End If
                End If
            End If

            ' A positive System_abandon_island<id> key for this regime sets the island's level to
            ' -1. Later steps refuse such an island as a target, let its units skip the need and
            ' AIAttack checks when shipping, and send its idle units to the home island.
            tmp5 = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "System_abandon_island" & islandId.ToString, 2)))

            If tmp5 > 0 Then
                islandStartEconomicLevel(islandId) = -1
            End If

            ' This step can only lower the need: islands weighted below avgFriendlyWeight get a
            ' proportional cut. For example, need 90 with weight 450 and an average of 900 gives
            ' 45.
            needValue = Math.Min(needValue, CInt(needValue * islandWeight / avgFriendlyWeight))
            tmp4 = needValue

            garrisonNeed.AddWeight(islandId, tmp4, 0, 0, 0, 0, 0, True, False, False)
        Next

        freeTroops = New SimpleList()
        idealTarget = New SimpleList()
        realTarget = New SimpleList()

        ' Free troops on an island are what remains after its garrison need plus a share of local
        ' enemy power. That share grows with the number of islands holding friendly troops.
        ' Counter is the last index, so 1 means two islands, and a single island adds nothing.
        For i = 0 To friendlyTroops.Counter
            tmp1 = friendlyTroops.Id(i)
            tmp2 = friendlyTroops.Weight(i)
            tmp3 = garrisonNeed.FindWeight(tmp1, -1, -1, -1, -1, -1)
            tmp5 = enemyTroops.FindNr(tmp1, -1, -1, -1, -1, -1)
            tmp6 = 0

            If tmp5 > -1 Then
                tmp6 = enemyTroops.Weight(tmp5)
            End If

            If friendlyTroops.Counter = 1 Then
                tmp3 += CInt(tmp6 / 3)
            End If
            If friendlyTroops.Counter = 2 Then
                tmp3 += CInt(tmp6 / 2.2)
            End If
            If friendlyTroops.Counter = 3 Then
                tmp3 += CInt(tmp6 / 2)
            End If
            If friendlyTroops.Counter = 4 Then
                tmp3 += CInt(tmp6 / 1.8)
            End If
            If friendlyTroops.Counter = 5 Then
                tmp3 += CInt(tmp6 / 1.6)
            End If
            If friendlyTroops.Counter >= 6 Then
                tmp3 += CInt(tmp6 / 1.4)
            End If

            ' Example: 100 friendly, need 40 and enemy 33 with three islands (33÷2.2 = 15) leave
            ' 45. That is kept because it is at least 20 and at least 15. Leftovers below a fifth
            ' of the island's troops, or below 15, are set to 0 so that small remnants are not
            ' listed as free.
            tmp4 = tmp2 - tmp3

            If tmp4 > 0 And (tmp4 < tmp2 / 5 Or tmp4 < 15) Then
                tmp4 = 0
            End If

            If tmp4 > 0 Then
                freeTroops.AddWeight(tmp1, tmp4, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next

        contractList = New SimpleList()

        ai.AddLog("")
        ai.AddLog("CONTRACTS ACTIVE")
        ai.AddLog("")

        ' This second contract pass builds contractList for the scoring and shipping steps. LIS is
        ' scaled down as the end round nears: 0 rounds left ÷20, 1 ÷10, 2 ÷7, 3 or 4 ÷4, 5 or 6
        ' ÷2, 7 or more unchanged. For example, 800 LIS with 3 rounds left counts 200.
        For i = ai.game.Data.StringListObj(slotContracts).Length To 0 Step -1
            readValue = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 1)))
            codeValue = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 2)))

            If readValue = RegimeId And codeValue = 2 Then
                hexX = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 3)))
                hexX2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 4)))
                hexY = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 8)))
                hexY2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 9)))
                lisValue = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 10)))
                unmodLis2 = lisValue
                roundStart = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 6)))
                roundEnd = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(i, 7)))

                If data.Round >= roundStart And data.Round <= roundEnd Then
                    roundsLeft = roundEnd - data.Round

                    If roundsLeft <= 0 Then
                        lisValue = CInt(lisValue / 20)
                    ElseIf roundsLeft <= 1 Then
                        lisValue = CInt(lisValue / 10)
                    ElseIf roundsLeft <= 2 Then
                        lisValue = CInt(lisValue / 7)
                    ElseIf roundsLeft <= 4 Then
                        lisValue = CInt(lisValue / 4)
                    ElseIf roundsLeft <= 6 Then
                        lisValue = CInt(lisValue / 2)
                    End If

                    ai.AddLog("-Contract [slot#" & i.ToString & "] " & lisValue.ToString & " LIS...... (unmodLis=" & unmodLis2.ToString & ")  .....     (Island " & iMap.Value(hexX, hexY).ToString & "=>" & iMap.Value(hexX2, hexY2).ToString & ")  ... round " & roundStart.ToString & "-" & roundEnd.ToString)

                    skipContract = False

                    ' Both end hexes must border the sea and lie on islands. Each accepted
                    ' contract is stored in both directions (id is one island, data 1 the other),
                    ' so a lookup from either end finds it.
                    If Not ai.game.HandyFunctionsObj.IsHexNextToSea(hexX, hexY, 0) Or Not ai.game.HandyFunctionsObj.IsHexNextToSea(hexX2, hexY2, 0) Then
                        skipContract = True
                    End If

                    If Not skipContract Then
                        islandFrom = iMap.Value(hexX, hexY)
                        islandTo = iMap.Value(hexX2, hexY2)

                        If islandFrom > 0 And islandTo > 0 Then
                            contractList.AddWeight(islandFrom, lisValue, islandTo, 0, 0, 0, 0, False, False, False)
                            contractList.AddWeight(islandTo, lisValue, islandFrom, 0, 0, 0, 0, False, False, False)
                        End If
                    End If
                End If
            End If
        Next

        abandonFound = False
        homeIsland = -1

        '//////////////////////////////////////////////////////////////////
        '
        ' Ideal (pass 1) and real (pass 2) target islands
        '
        '//////////////////////////////////////////////////////////////////

        For pass = 1 To 2
            ' Pass 1 fills idealTarget without a need test. Pass 2 fills realTarget, only with
            ' islands that are at war or short of their garrison. In each pass, every island with
            ' free troops scores the islands attached to it.
            For i = 0 To freeTroops.Counter
                If freeTroops.Weight(i) > 0 Then
                    tmp1 = freeTroops.Id(i)

                    For j = 0 To iAttach.Counter
                        allowIsland = True
                        doubleWeight = False
                        halveWeight = False

                        ' A friendly candidate other than the source is refused unless it holds
                        ' few friendly hexes (iFriendly data 1 under 10 and under a third of its
                        ' size) or is below its garrison need. In the second case its weight is
                        ' doubled when our troops there are under four times the enemy, and halved
                        ' otherwise. An abandoned friendly island is always refused.
                        If iFriendly.FindNr(iAttach.Id(j), -1, -1, -1, -1, -1) > -1 And Not (freeTroops.Id(i) = iAttach.Id(j)) Then
                            If islandStartEconomicLevel(iAttach.Id(j)) > -1 Then
                                allowIsland = False

                                If iFriendly.FindData(iAttach.Id(j), 1) < 10 And iAll.FindData(iAttach.Id(j), 1) / 3 > iFriendly.FindData(iAttach.Id(j), 1) Then
                                    allowIsland = True
                                ElseIf friendlyTroops.FindWeight(iAttach.Id(j), -1, -1, -1, -1, -1) < garrisonNeed.FindWeight(iAttach.Id(j), -1, -1, -1, -1, -1) Then
                                    If friendlyTroops.FindWeight(iAttach.Id(j), -1, -1, -1, -1, -1) < enemyTroops.FindWeight(iAttach.Id(j), -1, -1, -1, -1, -1) * 4 Then
                                        doubleWeight = True
                                        allowIsland = True
                                    Else
                                        halveWeight = True
                                        allowIsland = True
                                    End If
                                End If
                            Else
                                abandonFound = True
                                allowIsland = False
                            End If
                        End If

                        ' A candidate must also border a sea zone in one of our trader zones, as
                        ' recorded in islandTraders.
                        If allowIsland Then
                            tradeLinked = False

                            For k = 0 To islandTraders.Counter
                                If islandTraders.Id(k) = iAttach.Id(j) Then
                                    tmp5 = islandTraders.Data1(k)
                                    If ourTraderZones.FindNr(tmp5, -1, -1, -1, -1, -1) > -1 And tmp5 > 0 Then
                                        tradeLinked = True
                                    End If
                                End If
                            Next

                            If Not tradeLinked Then
                                allowIsland = False
                            End If
                        End If

                        ' Only islands attached to the source directly, or through one
                        ' intermediate island whose own parent is the source, are scored.
                        If allowIsland And Not (freeTroops.Id(i) = iAttach.Id(j)) Then
                            chainLinked = False
                            tmp5 = iAttach.Data1(j)

                            If tmp5 > 0 Then
                                tmp6 = iAttach.FindNr(tmp5, -1, -1, -1, -1, -1)
                                If tmp6 > -1 AndAlso iAttach.Data1(tmp6) = tmp1 Then
                                    chainLinked = True
                                End If
                            End If

                            If iAttach.Data1(j) = tmp1 Or chainLinked Then
                                tmp5 = iAttach.Id(j)

                                If islandAtWar(tmp5) Or pass = 1 Or friendlyTroops.FindWeight(tmp5, -1, -1, -1, -1, -1) < garrisonNeed.FindWeight(tmp5, -1, -1, -1, -1, -1) Then
                                    tmp2 = iAll.FindWeight(tmp5, -1, -1, -1, -1, -1)

                                    If tmp2 > 0 Then
                                        tmp3 = enemyTroops.FindWeight(tmp5, -1, -1, -1, -1, -1)
                                        ' Example: weight 200, enemy 30 and totalPower 1000 give
                                        ' 200×1000/(30+100)+200 ≈ 1738, which the cap brings back
                                        ' to 200. The average on the next line then stays 200.
                                        tmp4 = CInt(1 * CInt(tmp2 * (totalPower / (tmp3 + Math.Max(1, totalPower / 10))) + tmp2) / 1)

                                        If tmp2 < tmp4 Then
                                            tmp4 = tmp2
                                        End If

                                        tmp4 = CInt((tmp2 + tmp2 + tmp4) / 3)

                                        ' Free troops are compared with enemy troops on the
                                        ' candidate. Over 8× multiplies the score by 5, over 5× by
                                        ' 3, over 3× by 2 and over 2× by 1.5. Between 1× and 2×
                                        ' there is no change, and at or below the enemy the factor
                                        ' falls from 0.5 to 0.005. With no enemy at all, any free
                                        ' troops give ×5.
                                        If freeTroops.Weight(i) > tmp3 * 8 Then
                                            tmp4 *= 5
                                        ElseIf freeTroops.Weight(i) > tmp3 * 5 Then
                                            tmp4 *= 3
                                        ElseIf freeTroops.Weight(i) > tmp3 * 3 Then
                                            tmp4 *= 2
                                        ElseIf freeTroops.Weight(i) > tmp3 * 2 Then
                                            tmp4 = CInt(tmp4 * 1.5)
                                        ElseIf freeTroops.Weight(i) <= tmp3 Then
                                            If freeTroops.Weight(i) > tmp3 * 0.8 Then
                                                tmp4 = CInt(tmp4 * 0.5)
                                            ElseIf freeTroops.Weight(i) > tmp3 * 0.75 Then
                                                tmp4 = CInt(tmp4 * 0.25)
                                            ElseIf freeTroops.Weight(i) > tmp3 * 0.66 Then
                                                tmp4 = CInt(tmp4 * 0.15)
                                            ElseIf freeTroops.Weight(i) > tmp3 / 2 Then
                                                tmp4 = CInt(tmp4 * 0.1)
                                            ElseIf freeTroops.Weight(i) > tmp3 / 3 Then
                                                tmp4 = CInt(tmp4 * 0.05)
                                            ElseIf freeTroops.Weight(i) > tmp3 / 5 Then
                                                tmp4 = CInt(tmp4 * 0.02)
                                            ElseIf freeTroops.Weight(i) > tmp3 / 10 Then
                                                tmp4 = CInt(tmp4 * 0.01)
                                            Else
                                                tmp4 = CInt(tmp4 * 0.005)
                                            End If
                                        End If

                                        ' A candidate whose friendly troops are under a fifth of
                                        ' its garrison need gets ×4.
                                        If friendlyTroops.FindWeight(tmp5, -1, -1, -1, -1, -1) < garrisonNeed.FindWeight(tmp5, -1, -1, -1, -1, -1) * 0.2 Then
                                            tmp4 *= 4
                                        End If

                                        ' When free troops are fewer than the enemy, large islands
                                        ' are boosted by up to ×6, and islands of size 75 or less
                                        ' are cut, down to an eighth.
                                        If freeTroops.Weight(i) < tmp3 Then
                                            tmp6 = iAll.FindData(tmp5, 1)

                                            If tmp6 > 3500 Then
                                                tmp4 *= 6
                                            ElseIf tmp6 > 2200 Then
                                                tmp4 *= 5
                                            ElseIf tmp6 > 1400 Then
                                                tmp4 *= 4
                                            ElseIf tmp6 > 800 Then
                                                tmp4 *= 3
                                            ElseIf tmp6 > 500 Then
                                                tmp4 = CInt(tmp4 * 2.5)
                                            ElseIf tmp6 > 250 Then
                                                tmp4 *= 2
                                            ElseIf tmp6 > 130 Then
                                                tmp4 = CInt(tmp4 * 1.5)
                                            ElseIf tmp6 > 100 Then
                                                tmp4 *= 1
                                            ElseIf tmp6 > 75 Then
                                                tmp4 = CInt(tmp4 * 0.66)
                                            ElseIf tmp6 > 50 Then
                                                tmp4 = CInt(tmp4 / 2)
                                            ElseIf tmp6 > 25 Then
                                                tmp4 = CInt(tmp4 / 4)
                                            Else
                                                tmp4 = CInt(tmp4 / 8)
                                            End If
                                        End If

                                        If doubleWeight Then
                                            tmp4 *= 2
                                        ElseIf halveWeight Then
                                            tmp4 = CInt(tmp4 / 2)
                                        End If

                                        ' Contract LIS from the source to the candidate, looked up
                                        ' by id and data 1, boosts the score from ×1.5 at 100 up
                                        ' to ×5 at 5000. The shorter of the two measured distances
                                        ' then cuts it, from ×0.8 above 16 down to ×0.2 above 66.
                                        ' Example: 200 with free troops over 3× the enemy becomes
                                        ' 400, 400 LIS makes it 800, and distance 30 (×0.55) ends
                                        ' at 440.
                                        tmp7 = contractList.FindWeight(tmp1, tmp5, -1, -1, -1, -1)

                                        If tmp7 >= 5000 Then
                                            tmp4 *= 5
                                        ElseIf tmp7 >= 2000 Then
                                            tmp4 *= 4
                                        ElseIf tmp7 >= 800 Then
                                            tmp4 *= 3
                                        ElseIf tmp7 >= 350 Then
                                            tmp4 *= 2
                                        ElseIf tmp7 >= 100 Then
                                            tmp4 = CInt(tmp4 * 1.5)
                                        End If

                                        tmp7 = Math.Min(islandDistance(freeTroops.Id(i), iAttach.Id(j)), islandDistance(iAttach.Id(j), freeTroops.Id(i)))

                                        If tmp7 > 66 Then
                                            tmp4 = CInt(tmp4 * 0.2)
                                        ElseIf tmp7 > 50 Then
                                            tmp4 = CInt(tmp4 * 0.25)
                                        ElseIf tmp7 > 35 Then
                                            tmp4 = CInt(tmp4 * 0.4)
                                        ElseIf tmp7 > 27 Then
                                            tmp4 = CInt(tmp4 * 0.55)
                                        ElseIf tmp7 > 22 Then
                                            tmp4 = CInt(tmp4 * 0.7)
                                        ElseIf tmp7 > 16 Then
                                            tmp4 = CInt(tmp4 * 0.8)
                                        End If

                                        If pass = 1 Then
                                            idealTarget.AddWeight(tmp5, tmp4, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                        If pass = 2 Then
                                            realTarget.AddWeight(tmp5, tmp4, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' homeIsland is the last attached island, in iAttach order, with level 4. It anchors the
        ' distance caps below, and it is offered as a real target with weight 1 when no scoring
        ' reached it.
        For j = 0 To iAttach.Counter
            If islandStartEconomicLevel(iAttach.Id(j)) = 4 Then
                homeIsland = iAttach.Id(j)
            End If
        Next

        If homeIsland > 0 AndAlso realTarget.FindNr(homeIsland, -1, -1, -1, -1, -1) = -1 Then
            realTarget.AddWeight(homeIsland, 1, 0, 0, 0, 0, 0, True, False, False)
        End If

        islandNeed = New SimpleList()

        ' islandNeed is the larger of the garrison shortfall and the enemy surplus over our
        ' troops. For example, need 50, friendly 30 and enemy 45 give max(20, 15) = 20. Target
        ' islands with neither get 1 when we have a need or troops there, and 40 otherwise, so the
        ' shipping rules still find some need to fill.
        For i = 1 To islandTotal
            tmp1 = garrisonNeed.FindWeight(i, -1, -1, -1, -1, -1) - friendlyTroops.FindWeight(i, -1, -1, -1, -1, -1)
            tmp2 = enemyTroops.FindWeight(i, -1, -1, -1, -1, -1) - friendlyTroops.FindWeight(i, -1, -1, -1, -1, -1)
            tmp3 = Math.Max(tmp1, tmp2)

            If tmp3 > 0 Then
                islandNeed.AddWeight(i, tmp3, 0, 0, 0, 0, 0, True, False, False)
            ElseIf realTarget.FindWeight(i, -1, -1, -1, -1, -1) > 0 Or idealTarget.FindWeight(i, -1, -1, -1, -1, -1) > 0 Then
                If garrisonNeed.FindWeight(i, -1, -1, -1, -1, -1) > 0 Or friendlyTroops.FindWeight(i, -1, -1, -1, -1, -1) > 0 Then
                    islandNeed.AddWeight(i, 1, 0, 0, 0, 0, 0, True, False, False)
                Else
                    islandNeed.AddWeight(i, 40, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next

        firstTarget = 0
        targetIsland = 0

        ' Both lists are sorted again before and after each trim, so the position-based cuts work
        ' on the current order.
        idealTarget.ReverseSortHighSpeed(False)
        realTarget.ReverseSortHighSpeed(False)

        '//////////////////////////////////////////////////////////////////
        '
        ' Distance and count limits for new targets by game progress
        '
        '//////////////////////////////////////////////////////////////////

        maxDistance = 0
        maxNewTargets = 0
        ' The game setting in slotGameKeys row 42, column 2 chooses one of three round schedules.
        ' The caps rise with the round until they become unlimited (999) after round 130, 90 or
        ' 50, and settings above 20 are unlimited from the start. For example, setting 10 at round
        ' 30 allows distance 35 and 3 new targets, while round 1 at setting 0 allows none.
        gameSpeedSetting = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2)))

        If gameSpeedSetting <= 0 Then
            If data.Round <= 12 Then
                maxDistance = 0
                maxNewTargets = 0
            ElseIf data.Round <= 24 Then
                maxDistance = 15
                maxNewTargets = 1
            ElseIf data.Round <= 38 Then
                maxDistance = 25
                maxNewTargets = 2
            ElseIf data.Round <= 60 Then
                maxDistance = 35
                maxNewTargets = 3
            ElseIf data.Round <= 90 Then
                maxDistance = 45
                maxNewTargets = 5
            ElseIf data.Round <= 130 Then
                maxDistance = 65
                maxNewTargets = 999
            Else
                maxDistance = 999
                maxNewTargets = 999
            End If
        ElseIf gameSpeedSetting <= 10 Then
            If data.Round <= 5 Then
                maxDistance = 0
                maxNewTargets = 0
            ElseIf data.Round <= 15 Then
                maxDistance = 15
                maxNewTargets = 1
            ElseIf data.Round <= 25 Then
                maxDistance = 25
                maxNewTargets = 2
            ElseIf data.Round <= 40 Then
                maxDistance = 35
                maxNewTargets = 3
            ElseIf data.Round <= 60 Then
                maxDistance = 45
                maxNewTargets = 5
            ElseIf data.Round <= 90 Then
                maxDistance = 65
                maxNewTargets = 999
            Else
                maxDistance = 999
                maxNewTargets = 999
            End If
        ElseIf gameSpeedSetting <= 20 Then
            If data.Round <= 3 Then
                maxDistance = 0
                maxNewTargets = 0
            ElseIf data.Round <= 10 Then
                maxDistance = 15
                maxNewTargets = 1
            ElseIf data.Round <= 18 Then
                maxDistance = 25
                maxNewTargets = 2
            ElseIf data.Round <= 25 Then
                maxDistance = 35
                maxNewTargets = 3
            ElseIf data.Round <= 35 Then
                maxDistance = 45
                maxNewTargets = 5
            ElseIf data.Round <= 50 Then
                maxDistance = 65
                maxNewTargets = 999
            Else
                maxDistance = 999
                maxNewTargets = 999
            End If
        Else
            maxDistance = 999
            maxNewTargets = 999
        End If

        ' In debug mode the caps are fixed at 45 and 5, whatever the round.
        If DrawMod.TGame.EventRelatedObj.Helper_IsDebug() Then
            maxDistance = 45
            maxNewTargets = 5
        End If

        ' Non-friendly ideal targets farther from homeIsland than maxDistance are dropped, and all
        ' of them are dropped when there is no home island; friendly islands always stay. The loop
        ' runs backward so that RemoveNr does not shift entries still to be visited.
        For i = idealTarget.Counter To 0 Step -1
            remove1 = False

            If homeIsland < 1 Then
                remove1 = True
            Else
                tmp1 = idealTarget.Id(i)
                tmp2 = Math.Min(islandDistance(tmp1, homeIsland), islandDistance(homeIsland, tmp1))
                If tmp2 > maxDistance Then
                    remove1 = True
                End If
            End If

            If remove1 AndAlso iFriendly.FindNr(idealTarget.Id(i), -1, -1, -1, -1, -1) = -1 Then
                idealTarget.RemoveNr(i)
            End If
        Next

        idealTarget.ReverseSortHighSpeed(False)

        ' After sorting again, non-friendly entries survive only in the first positions. The limit
        ' is maxNewTargets minus iFriendly.Counter, so with five new targets allowed and two
        ' friendly islands only positions 0 to 3 survive. Friendly entries also count toward the
        ' positions.
        For i = idealTarget.Counter To 0 Step -1
            remove2 = False

            If i + 1 > maxNewTargets Then
                remove2 = True
            End If

            If i + 1 > maxNewTargets + 1 - (iFriendly.Counter + 1) Then
                remove2 = True
            End If

            If remove2 AndAlso iFriendly.FindNr(idealTarget.Id(i), -1, -1, -1, -1, -1) = -1 Then
                idealTarget.RemoveNr(i)
            End If
        Next

        ' The same distance and count trimming is applied to realTarget.
        For i = realTarget.Counter To 0 Step -1
            remove3 = False

            If homeIsland < 1 Then
                remove3 = True
            Else
                tmp1 = realTarget.Id(i)
                tmp2 = Math.Min(islandDistance(tmp1, homeIsland), islandDistance(homeIsland, tmp1))
                If tmp2 > maxDistance Then
                    remove3 = True
                End If
            End If

            If remove3 AndAlso iFriendly.FindNr(realTarget.Id(i), -1, -1, -1, -1, -1) = -1 Then
                realTarget.RemoveNr(i)
            End If
        Next

        realTarget.ReverseSortHighSpeed(False)

        For i = realTarget.Counter To 0 Step -1
            remove4 = False

            If i + 1 > maxNewTargets Then
                remove4 = True
            End If

            If i + 1 > maxNewTargets + 1 - (iFriendly.Counter + 1) Then
                remove4 = True
            End If

            If remove4 AndAlso iFriendly.FindNr(realTarget.Id(i), -1, -1, -1, -1, -1) = -1 Then
                realTarget.RemoveNr(i)
            End If
        Next

        idealTarget.ReverseSortHighSpeed(False)
        realTarget.ReverseSortHighSpeed(False)

        ' Real targets weighing less than a quarter of the average ideal weight are dropped.
        ' Unlike the filters above, this one can also remove friendly islands and the weight-1
        ' home island entry. For example, ideal weights of 800 and 400 give a cutoff of 150. With
        ' no ideal targets the cutoff is 0.
        tmp1 = 0
        tmp2 = 0

        For i = 0 To idealTarget.Counter
            tmp1 += 1
            tmp2 += idealTarget.Weight(i)
        Next

        If tmp1 > 0 Then
            tmp2 = CInt(tmp2 / tmp1)
            tmp2 = CInt(tmp2 / 4)
        End If

        For i = realTarget.Counter To 0 Step -1
            If realTarget.Weight(i) < tmp2 Then
                realTarget.RemoveNr(i)
            End If
        Next

        ' iTarget keeps a copy of the trimmed ideal list on the class.
        iTarget = idealTarget.Clone()

        If idealTarget.Counter > -1 Then
            firstTarget = idealTarget.Id(0)
        End If

        ' The unit type row (chosen by historical variable 1), column 4, decides with value 1
        ' whether a unit may be shipped on its own and whether it detaches from its HQ further
        ' down. Historical variable 11 above 0 forces that value to 1.
        slotUnitTypes = ai.game.HandyFunctionsObj.GetStringListByID(ai.game.EventRelatedObj.CheckStringlistID("SE_Data", 236, 0, 0))

        ' friendlyLeft tracks how much power each island still holds as units are assigned across
        ' all targets. contractListCopy is taken before any shipping reduces contractList.
        friendlyLeft = friendlyTroops.Clone()
        contractListCopy = contractList.Clone()

        '//////////////////////////////////////////////////////////////////
        '
        ' Assign free units to each real target
        '
        '//////////////////////////////////////////////////////////////////

        For targetNr = 0 To realTarget.Counter
            ' Targets are handled in realTarget order, so earlier targets take units, friendlyLeft
            ' and islandNeed first.
            targetIsland = realTarget.Id(targetNr)
            freeList = New SimpleList()
            target = targetIsland
            ' powerNeeded starts at twice the enemy power plus 5, and at least 25. It is then
            ' blended with the friendly troops already there, weighted by island size. Example:
            ' enemy 20 gives 50, and on a size-100 island with 10 friendly troops it becomes
            ' (30+10)/1.6 = 25. It reaches the full base once our troops there match it, and it
            ' never drops below 12.
            enemyPlus = enemyTroops.FindWeight(target, -1, -1, -1, -1, -1) + 5
            powerNeeded = Math.Max(25, enemyPlus * 2)

            tmp1 = iAll.FindData(target, 1)

            If tmp1 <= 33 Then
                powerNeeded = CInt((powerNeeded + Math.Min(powerNeeded, friendlyTroops.FindWeight(target, -1, -1, -1, -1, -1))) / 2)
            ElseIf tmp1 <= 80 Then
                powerNeeded = CInt((powerNeeded * 0.8 + Math.Min(powerNeeded, friendlyTroops.FindWeight(target, -1, -1, -1, -1, -1))) / 1.75)
            ElseIf tmp1 <= 150 Then
                powerNeeded = CInt((powerNeeded * 0.6 + Math.Min(powerNeeded, friendlyTroops.FindWeight(target, -1, -1, -1, -1, -1))) / 1.6)
            ElseIf tmp1 <= 300 Then
                powerNeeded = CInt((powerNeeded * 0.45 + Math.Min(powerNeeded, friendlyTroops.FindWeight(target, -1, -1, -1, -1, -1))) / 1.45)
            Else
                powerNeeded = CInt((powerNeeded * 0.3 + Math.Min(powerNeeded, friendlyTroops.FindWeight(target, -1, -1, -1, -1, -1))) / 1.3)
            End If

            If powerNeeded < 12 Then
                powerNeeded = 12
            End If

            assigned = 0

            ' freeList caps each source island's free troops at powerNeeded. assigned stays 0 in
            ' this loop, so the cap applies to each island separately. The list only decides
            ' whether any free troops exist at all.
            If targetIsland > 0 Then
                For i = 0 To freeTroops.Counter
                    tmp1 = freeTroops.Weight(i)

                    If tmp1 + assigned > powerNeeded Then
                        tmp1 = powerNeeded - assigned
                    End If

                    If tmp1 > 0 Then
                        freeList.AddWeight(freeTroops.Id(i), tmp1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            End If

            ' powerSent counts our troops on the target plus the power of every own unit already
            ' heading there.
            powerSent = friendlyTroops.FindWeight(targetIsland, -1, -1, -1, -1, -1)

            For i = 0 To ai.game.Data.UnitCounter
                If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn AndAlso (ai.game.Data.UnitObj(i).PreDef = -1 And ai.game.Data.UnitObj(i).AINavtargetX > -1) Then
                    tmp1 = iMap.Value(ai.game.Data.UnitObj(i).AINavtargetX, ai.game.Data.UnitObj(i).AINavtargetY)

                    If targetIsland = tmp1 Then
                        tmp2 = ai.game.HandyFunctionsObj.GetPowerPtsAbsolute(i, True, True)
                        powerSent += tmp2
                    End If
                End If
            Next

            ' The four sweeps run from strictest to loosest. The first sweep requires a contract
            ' of at least 100 between the two islands. Pass 1 also needs islandNeed to cover the
            ' whole unit and holds back large units of the two categories, and the first sweep of
            ' pass 2 needs islandNeed to cover half. The last sweep drops the need and AIAttack
            ' tests.
            If enemyPlus > 0 And freeList.Counter > -1 Then
                For pass = 1 To 2
                    passes2 = 2

                    For pass2 = 1 To passes2
                        For i = 0 To ai.game.Data.UnitCounter
                            ' Candidates are own free units (no target, PreDef -1) standing on an
                            ' island other than the target.
                            If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn AndAlso (ai.game.Data.UnitObj(i).PreDef = -1 And ai.game.Data.UnitObj(i).AINavtargetX < 0) AndAlso (Not (iMap.Value(ai.game.Data.UnitObj(i).X, ai.game.Data.UnitObj(i).Y) = targetIsland) And iMap.Value(ai.game.Data.UnitObj(i).X, ai.game.Data.UnitObj(i).Y) > 0) Then
                                hisNr = ai.game.Data.UnitObj(i).Historical

                                ' Only historical types up to 5 are shipped. A type 5 unit is
                                ' measured with unitPower, which is its own power plus that of its
                                ' free subordinates.
                                If hisNr > -1 AndAlso ai.game.Data.HistoricalUnitObj(hisNr).Type <= 5 Then
                                    tmp1 = ai.game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(1)
                                    tmp8 = ai.game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(11)
                                    tmp2 = CInt(Val(ai.game.Data.StringListObj(slotUnitTypes).GetData(0, tmp1, 4)))

                                    If tmp8 > 0 Then
                                        tmp2 = 1
                                    End If

                                    If ai.game.Data.HistoricalUnitObj(hisNr).Type = 5 Then
                                        tmp3 = unitPower(i)
                                    Else
                                        tmp3 = ai.game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                                    End If

                                    skipUnit = False

                                    ' In pass 1, a unit of TempCategory 2 or TempCategory2 14
                                    ' stays back when its power exceeds half of our troops already
                                    ' on the target.
                                    If pass = 1 AndAlso (ai.game.Data.UnitObj(i).TempCategory = 2 Or ai.game.Data.UnitObj(i).TempCategory2 = 14) AndAlso friendlyTroops.FindWeight(target, -1, -1, -1, -1, -1) / 2 < tmp3 Then
                                        skipUnit = True
                                    End If

                                    tmp4 = iMap.Value(ai.game.Data.UnitObj(i).X, ai.game.Data.UnitObj(i).Y)

                                    If tmp4 > 0 Then
                                        ' Units on an abandoned island may only leave toward a
                                        ' target joined to that island by a contract of at least
                                        ' 100. In return, they are exempt from the need and
                                        ' AIAttack checks.
                                        If islandStartEconomicLevel(tmp4) = -1 And contractList.FindWeight(tmp4, target, -1, -1, -1, -1) < 100 Then
                                            skipUnit = True
                                        End If

                                        If pass = 1 And pass2 = 1 AndAlso (contractList.FindWeight(tmp4, target, -1, -1, -1, -1) < 100 And contractList.FindWeight(target, tmp4, -1, -1, -1, -1) < 100) Then
                                            skipUnit = True
                                        End If

                                        If pass = 1 Then
                                            If islandNeed.FindWeight(target, -1, -1, -1, -1, -1) < tmp3 And Not (islandStartEconomicLevel(tmp4) = -1) Then
                                                skipUnit = True
                                            End If
                                        ElseIf pass = 2 And pass2 = 1 Then
                                            If islandNeed.FindWeight(target, -1, -1, -1, -1, -1) < tmp3 / 2 And Not (islandStartEconomicLevel(tmp4) = -1) Then
                                                skipUnit = True
                                            End If
                                        End If
                                    Else
                                        skipUnit = True
                                    End If

                                    ' Units with AIAttack 1 are taken only in the last sweep,
                                    ' unless they stand on an abandoned island.
                                    If data.UnitObj(i).AIAttack = 1 And pass = 1 And Not (islandStartEconomicLevel(tmp4) = -1) Then
                                        skipUnit = True
                                    ElseIf data.UnitObj(i).AIAttack = 1 And pass = 2 And pass2 = 1 And Not (islandStartEconomicLevel(tmp4) = -1) Then
                                        skipUnit = True
                                    End If

                                    ' And binds tighter than Or here. The unit goes if it fits
                                    ' under powerNeeded, or if nothing has been sent yet in pass
                                    ' 2, and only if its unit type value is 1 or it is a type 5
                                    ' unit standing on an island.
                                    If Not skipUnit And (tmp3 + powerSent < powerNeeded Or powerSent = 0 And pass = 2) AndAlso (tmp2 = 1 Or ai.game.Data.HistoricalUnitObj(hisNr).Type = 5 And iMap.Value(ai.game.Data.UnitObj(i).X, ai.game.Data.UnitObj(i).Y) > 0) Then
                                        ' The source island must still cover its garrison need
                                        ' after the unit leaves, or four times that need when it
                                        ' is at war and its war power exceeds a sixth of the need.
                                        ' Example: 120 left minus a unit of 30 leaves 90, enough
                                        ' for a need of 25 unless the island's war power is over
                                        ' 25/6, which raises the bar to 100.
                                        tmp5 = friendlyLeft.FindWeight(tmp4, -1, -1, -1, -1, -1) - tmp3
                                        keepFactor = 1.0F

                                        If islandAtWar(iMap.Value(ai.game.Data.UnitObj(i).X, ai.game.Data.UnitObj(i).Y)) AndAlso islandWarPower(iMap.Value(ai.game.Data.UnitObj(i).X, ai.game.Data.UnitObj(i).Y)) > garrisonNeed.FindWeight(tmp4, -1, -1, -1, -1, -1) / 6 Then
                                            keepFactor = 4.0F
                                        End If

                                        If tmp5 >= keepFactor * garrisonNeed.FindWeight(tmp4, -1, -1, -1, -1, -1) Then
                                            canSend = True

                                            ' A type 5 unit is held back while any of its
                                            ' non-PreDef subordinates stands on another island, so
                                            ' an HQ group ships only when it is together.
                                            If ai.game.Data.HistoricalUnitObj(hisNr).Type = 5 Then
                                                For j = 0 To ai.game.Data.UnitCounter
                                                    If ai.game.Data.UnitObj(j).HQ = i AndAlso ai.game.Data.UnitObj(j).PreDef = -1 AndAlso iMap.Value(data.UnitObj(j).X, data.UnitObj(j).Y) <> iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y) Then
                                                        canSend = False
                                                    End If
                                                Next
                                            End If

                                            If canSend Then
                                                ' Sending also targets the unit's free subordinates
                                                ' at the target's landing hex. Each of them takes
                                                ' its unit weight off the contract in both
                                                ' directions, and islandNeed is lowered by the power
                                                ' sent.
                                                powerSent += tmp3
                                                friendlyLeft.RemoveWeight(tmp4, tmp3, 0, 0, 0, 0, 0, True, False)

                                                For j = 0 To ai.game.Data.UnitCounter
                                                    If (j = i Or ai.game.Data.UnitObj(j).HQ = i) AndAlso (ai.game.Data.UnitObj(j).PreDef = -1 And ai.game.Data.UnitObj(j).AINavtargetX < 0) Then
                                                        ai.game.Data.UnitObj(j).AINavtargetX = islandX(targetIsland)
                                                        ai.game.Data.UnitObj(j).AINavtargetY = islandY(targetIsland)

                                                        tmp7 = ai.game.HandyFunctionsObj.GetUnitWeight(j, False, True)
                                                        contractList.RemoveWeight(tmp4, tmp7, target, 0, 0, 0, 0, True, True)
                                                        contractList.RemoveWeight(target, tmp7, tmp4, 0, 0, 0, 0, True, True)
                                                    End If
                                                Next
                                                islandNeed.RemoveWeight(target, tmp3, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                Next
            End If

            ' Applies when powerSent exceeds 1.2 × powerNeeded + 25. Queued shipments to this
            ' island, made of units that already had targets when troops were counted, are then
            ' released while powerSent plus the entry's weight still exceeds that limit. Example:
            ' need 50 gives a limit of 85; from 120, an entry of 30 (150 > 85) leaves 90, and a
            ' next entry of 40 (130 > 85) leaves 50.
            If powerSent > powerNeeded * 1.2 + 25 Then
                shippingQueue.ReverseSort()

                For i = shippingQueue.Counter To 0 Step -1
                    If shippingQueue.Data1(i) = targetIsland AndAlso powerSent > powerNeeded * 1.2 + 25 - shippingQueue.Weight(i) Then
                        powerSent -= shippingQueue.Weight(i)

                        ai.AddLog("*** RELEASED **** " & data.UnitObj(shippingQueue.Id(i)).Name & " to island #" & targetIsland.ToString)

                        ' Releasing an entry clears the target of the queued unit and of every
                        ' unit whose HQ it is. The loop runs backward so that RemoveNr does not
                        ' skip entries.
                        For j = 0 To ai.game.Data.UnitCounter
                            If ai.game.Data.UnitObj(j).HQ = shippingQueue.Id(i) Or j = shippingQueue.Id(i) Then
                                ai.game.Data.UnitObj(j).AINavtargetX = -1
                                ai.game.Data.UnitObj(j).AINavtargetY = -1
                            End If
                        Next

                        shippingQueue.RemoveNr(i)
                    End If
                Next
            End If

            ' contractTotal sums the remaining contract weight that touches this target at either
            ' end, capped at 3000. Queued shipments are then released while powerSent exceeds a
            ' fifth of that total. Example: a total of 1000 allows 200, so starting from 260,
            ' releasing entries of 50 and 30 stops at 180. With no contracts, every queued entry
            ' to this island is released while powerSent is above 0.
            contractTotal = 0

            For i = 0 To contractListCopy.Counter
                If contractList.Id(i) = target Then
                    contractTotal += contractList.Weight(i)
                End If
                If contractList.Data1(i) = target Then
                    contractTotal += contractList.Weight(i)
                End If
            Next

            If contractTotal > 3000 Then
                contractTotal = 3000
            End If

            If powerSent * 10 > contractTotal * 2 Then
                shippingQueue.ReverseSort()

                For i = shippingQueue.Counter To 0 Step -1
                    If shippingQueue.Data1(i) = targetIsland AndAlso powerSent * 10 > contractTotal * 2 Then
                        powerSent -= shippingQueue.Weight(i)

                        ai.AddLog("*** TOO-MUCH SHIPPING QUEUE RELEASED **** " & data.UnitObj(shippingQueue.Id(i)).Name & " to island #" & targetIsland.ToString)

                        For j = 0 To ai.game.Data.UnitCounter
                            If ai.game.Data.UnitObj(j).HQ = shippingQueue.Id(i) Or j = shippingQueue.Id(i) Then
                                ai.game.Data.UnitObj(j).AINavtargetX = -1
                                ai.game.Data.UnitObj(j).AINavtargetY = -1
                            End If
                        Next

                        shippingQueue.RemoveNr(i)
                    End If
                Next
            End If
        Next

        ' An island still below its garrison need calls back the queued units standing on it,
        ' together with their subordinates. The shortfall is checked again for each entry, and
        ' friendlyTroops is raised as units are held back.
        For k = 1 To islandTotal
            If garrisonNeed.FindWeight(k, -1, -1, -1, -1, -1) > friendlyTroops.FindWeight(k, -1, -1, -1, -1, -1) Then
                For i = shippingQueue.Counter To 0 Step -1
                    If garrisonNeed.FindWeight(k, -1, -1, -1, -1, -1) > friendlyTroops.FindWeight(k, -1, -1, -1, -1, -1) AndAlso iMap.Value(data.UnitObj(shippingQueue.Id(i)).X, data.UnitObj(shippingQueue.Id(i)).Y) = k Then
                        ai.AddLog("*** GARRISON IS MISSING - Abandon Shipping to other Island **** " & data.UnitObj(shippingQueue.Id(i)).Name)

                        For j = 0 To ai.game.Data.UnitCounter
                            If ai.game.Data.UnitObj(j).HQ = shippingQueue.Id(i) Or j = shippingQueue.Id(i) Then
                                ai.game.Data.UnitObj(j).AINavtargetX = -1
                                ai.game.Data.UnitObj(j).AINavtargetY = -1
                                friendlyTroops.AddWeight(k, shippingQueue.FindWeight(j, -1, -1, -1, -1, -1), 0, 0, 0, 0, 0, True, False, False)
                            End If
                        Next

                        shippingQueue.RemoveNr(i)
                    End If
                Next
            End If
        Next

        ai.AddLog("")
        ai.AddLog("KEEP TROOPS TOGETHER OF OHQ")

        ' Keeps type 5 HQs and their subordinates of type under 5 on the same course. hqHasTarget
        ' ends true only when the HQ has a target on another island.
        For i = 0 To ai.game.Data.UnitCounter
            If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn And ai.game.Data.UnitObj(i).IsHQ AndAlso ai.game.Data.UnitObj(i).PreDef = -1 Then
                hqHis = ai.game.Data.UnitObj(i).Historical

                If data.HistoricalUnitObj(hqHis).Type = 5 Then
                    For j = 0 To data.UnitCounter
                        If data.UnitObj(j).HQ = i Then
                            subHis = data.UnitObj(j).Historical
                            If subHis = -1 Then Continue For
                            tmp1 = ai.game.Data.HistoricalUnitObj(subHis).GiveHisVarValue(1)
                            tmp2 = CInt(Val(ai.game.Data.StringListObj(slotUnitTypes).GetData(0, tmp1, 4)))

                            If ai.game.Data.HistoricalUnitObj(subHis).Type < 5 Then
                                withHq = False
                                atTarget = False
                                hqHasTarget = False

                                If ai.game.Data.UnitObj(i).AINavtargetX > -1 Then
                                    hqHasTarget = True
                                End If

                                ' atTarget is set in one of two ways. If the HQ has a target, the
                                ' subordinate stands on that target's island. If it does not, a
                                ' subordinate whose unit type value is not 1 has its own target on
                                ' the HQ's current island.
                                If hqHasTarget Then
                                    If iMap.Value(data.UnitObj(i).AINavtargetX, data.UnitObj(i).AINavtargetY) = iMap.Value(data.UnitObj(j).X, data.UnitObj(j).Y) Then
                                        atTarget = True
                                    End If
                                ElseIf data.UnitObj(j).AINavtargetX > -1 And Not (tmp2 = 1) AndAlso iMap.Value(data.UnitObj(j).AINavtargetX, data.UnitObj(j).AINavtargetY) = iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y) Then
                                    atTarget = True
                                End If

                                If iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y) = iMap.Value(data.UnitObj(j).X, data.UnitObj(j).Y) Then
                                    withHq = True
                                End If

                                If data.UnitObj(i).AINavtargetX = -1 Then
                                    hqHasTarget = False
                                ElseIf iMap.Value(data.UnitObj(i).AINavtargetX, data.UnitObj(i).AINavtargetY) = iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y) Then
                                    hqHasTarget = False
                                End If

                                ' HQ without a real target: a subordinate away from it is sent to
                                ' the landing hex of the HQ's island if its unit type value is not
                                ' 1. If the value is 1, the subordinate's target is cleared and it
                                ' is reassigned to the HQ's own HQ.
                                If Not hqHasTarget Then
                                    If tmp2 <> 1 Then
                                        If Not withHq Then
                                            data.UnitObj(j).AINavtargetX = islandX(iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y))
                                            data.UnitObj(j).AINavtargetY = islandY(iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y))

                                            ai.AddLog("<HQ:" & data.UnitObj(i).Name & "> " & data.UnitObj(j).Name & " OHQ HAS NO TARGET, JOIN ITS CURRENT ISLAND - set to go to " & data.UnitObj(j).AINavtargetX.ToString & "," & data.UnitObj(j).AINavtargetY.ToString)
                                        End If
                                    ElseIf Not withHq Then
                                        data.UnitObj(j).AINavtargetX = -1
                                        data.UnitObj(j).AINavtargetY = -1
                                        data.UnitObj(j).HQ = data.UnitObj(i).HQ

                                        ai.AddLog("<HQ:" & data.UnitObj(i).Name & "> " & data.UnitObj(j).Name & " INDEPENDENT DETACHED - set to go to " & data.UnitObj(j).AINavtargetX.ToString & "," & data.UnitObj(j).AINavtargetY.ToString)
                                    End If
                                ElseIf withHq Then
                                    ' HQ with a target: a subordinate beside the HQ follows it to
                                    ' the target island's landing hex, and one already on the
                                    ' target island stops. A subordinate of unit type 1 elsewhere
                                    ' detaches to the HQ's HQ, and any other is sent to the target
                                    ' island's landing hex.
                                    data.UnitObj(j).AINavtargetX = islandX(iMap.Value(data.UnitObj(i).AINavtargetX, data.UnitObj(i).AINavtargetY))
                                    data.UnitObj(j).AINavtargetY = islandY(iMap.Value(data.UnitObj(i).AINavtargetX, data.UnitObj(i).AINavtargetY))

                                    ai.AddLog("<HQ:" & data.UnitObj(i).Name & "> " & data.UnitObj(j).Name & " OHQ HAS TARGET - WITH OHQ - BUT NOT AT TARGET - set to go to " & data.UnitObj(j).AINavtargetX.ToString & "," & data.UnitObj(j).AINavtargetY.ToString)
                                ElseIf atTarget Then
                                    data.UnitObj(j).AINavtargetX = -1
                                    data.UnitObj(j).AINavtargetY = -1

                                    ai.AddLog("<HQ:" & data.UnitObj(i).Name & "> " & data.UnitObj(j).Name & " OHQ HAS TARGET - ALREADY THERE - set to go to " & data.UnitObj(j).AINavtargetX.ToString & "," & data.UnitObj(j).AINavtargetY.ToString)
                                ElseIf tmp2 = 1 Then
                                    data.UnitObj(j).AINavtargetX = -1
                                    data.UnitObj(j).AINavtargetY = -1
                                    data.UnitObj(j).HQ = data.UnitObj(i).HQ

                                    ai.AddLog(data.UnitObj(j).Name & " OHQ HAS TARGET - NOT WITH OHQ NOR TARGET - INDEPENDENT DETACHED - set to go to " & data.UnitObj(j).AINavtargetX.ToString & "," & data.UnitObj(j).AINavtargetY.ToString)
                                Else
                                    data.UnitObj(j).AINavtargetX = islandX(iMap.Value(data.UnitObj(i).AINavtargetX, data.UnitObj(i).AINavtargetY))
                                    data.UnitObj(j).AINavtargetY = islandY(iMap.Value(data.UnitObj(i).AINavtargetX, data.UnitObj(i).AINavtargetY))

                                    ai.AddLog("<HQ:" & data.UnitObj(i).Name & "> " & data.UnitObj(j).Name & " OHQ HAS TARGET - NOT WITH OHQ NOR TARGET - set to go to " & data.UnitObj(j).AINavtargetX.ToString & "," & data.UnitObj(j).AINavtargetY.ToString)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ai.AddLog("")
        ai.AddLog("CANCEL OPS WITH ARTILLERY LANDING FIRST")

        ' Cancels the targets of category 2 or category2 14 units (historical type under 5) whose
        ' unitPower exceeds half of our troops on the target island. unitPower was filled only for
        ' units without a target at that point, so units that carried a target into this call read
        ' 0 and keep their targets.
        For i = 0 To ai.game.Data.UnitCounter
            If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn AndAlso ai.game.Data.UnitObj(i).PreDef = -1 AndAlso (ai.game.Data.UnitObj(i).TempCategory = 2 Or ai.game.Data.UnitObj(i).TempCategory2 = 14) Then
                his1 = ai.game.Data.UnitObj(i).Historical

                If his1 > -1 AndAlso data.HistoricalUnitObj(his1).Type < 5 And data.UnitObj(i).AINavtargetX > -1 Then
                    tmp1 = iMap.Value(data.UnitObj(i).AINavtargetX, data.UnitObj(i).AINavtargetY)

                    If tmp1 > 0 Then
                        tmp3 = unitPower(i)

                        If tmp3 > friendlyTroops.FindWeight(tmp1, -1, -1, -1, -1, -1) / 2 Then
                            data.UnitObj(i).AINavtargetX = -1
                            data.UnitObj(i).AINavtargetY = -1

                            ai.AddLog(data.UnitObj(i).Name & " cancelled.")
                        End If
                    End If
                End If
            End If
        Next

        ai.AddLog("")
        ai.AddLog("SEND BACK ABANDON ISLAND UNITS")

        ' homeIsland2 is the highest island id with level 4, searched over all islands rather than
        ' iAttach. It stays 0 when no such island exists, which skips the send-back.
        For i = 1 To islandTotal
            If islandStartEconomicLevel(i) = 4 Then
                homeIsland2 = i
            End If
        Next

        ' Idle own units of historical type under 8 standing on an abandoned island are sent to
        ' the home island's landing hex.
        For i = 0 To ai.game.Data.UnitCounter
            If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn AndAlso ai.game.Data.UnitObj(i).PreDef = -1 Then
                his2 = ai.game.Data.UnitObj(i).Historical

                If his2 > -1 AndAlso data.HistoricalUnitObj(his2).Type < 8 And data.UnitObj(i).AINavtargetX = -1 Then
                    tmp1 = iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y)

                    If tmp1 > 0 AndAlso homeIsland2 > 0 AndAlso islandStartEconomicLevel(tmp1) = -1 Then
                        data.UnitObj(i).AINavtargetX = islandX(homeIsland2)
                        data.UnitObj(i).AINavtargetY = islandY(homeIsland2)

                        ai.AddLog(data.UnitObj(i).Name & " sending back to homeIsland " & homeIsland2.ToString)
                    End If
                End If
            End If
        Next

        ai.AddLog("")

        ' These arrays are created fresh on each call and filled only for the islands in iAll, so
        ' any other island id reads 0.
        ReDim islandFriendlyTroops(islandTotal + 100)
        ReDim islandEnemyTroops(islandTotal + 100)

        ai.AddLog("DoOceansAnalysis_Troops")
        ai.AddLog("")
        ai.AddLog("Islands")
        ai.AddLog("")

        For i = 0 To iAll.Counter
            logText = "Island #" & iAll.Id(i).ToString & ", Friendly=" & friendlyTroops.FindWeight(iAll.Id(i), -1, -1, -1, -1, -1).ToString
            logText = logText & ", Enm=" & enemyTroops.FindWeight(iAll.Id(i), -1, -1, -1, -1, -1).ToString
            logText = logText & ", Garrison=" & garrisonNeed.FindWeight(iAll.Id(i), -1, -1, -1, -1, -1).ToString
            logText = logText & ", Free=" & freeTroops.FindWeight(iAll.Id(i), -1, -1, -1, -1, -1).ToString
            logText = logText & ", War=" & islandAtWar(iAll.Id(i)).ToString

            islandFriendlyTroops(iAll.Id(i)) = friendlyTroops.FindWeight(iAll.Id(i), -1, -1, -1, -1, -1)
            islandEnemyTroops(iAll.Id(i)) = enemyTroops.FindWeight(iAll.Id(i), -1, -1, -1, -1, -1)

            ai.AddLog(logText)
        Next

        ai.AddLog("")
        ai.AddLog("")
        ai.AddLog("Ideal Target")
        ai.AddLog("")

        For i = 0 To idealTarget.Counter
            logText = "Island #" & idealTarget.Id(i).ToString & ", Weight=" & idealTarget.Weight(i).ToString
            ai.AddLog(logText)
        Next

        ai.AddLog("")
        ai.AddLog("")
        ai.AddLog("Real Target")
        ai.AddLog("")

        For i = 0 To realTarget.Counter
            logText = "Island #" & realTarget.Id(i).ToString & ", Weight=" & realTarget.Weight(i).ToString
            ai.AddLog(logText)
        Next

        ai.AddLog("")
        ai.AddLog("")
        ai.AddLog("Units awaiting transport")
        ai.AddLog("")

        ' Lists every own non-PreDef unit that ends the call with a target, with its HQ, its
        ' current island and its target island.
        For i = 0 To ai.game.Data.UnitCounter
            If ai.game.Data.UnitObj(i).Regime = ai.game.Data.Turn And ai.game.Data.UnitObj(i).PreDef = -1 AndAlso ai.game.Data.UnitObj(i).AINavtargetX > -1 Then
                tmp1 = iMap.Value(ai.game.Data.UnitObj(i).AINavtargetX, ai.game.Data.UnitObj(i).AINavtargetY)

                logText = ""

                If ai.game.Data.UnitObj(i).HQ > -1 Then
                    logText = logText & "<HQ: " & ai.game.Data.UnitObj(ai.game.Data.UnitObj(i).HQ).Name & "> "
                End If

                tmp2 = iMap.Value(ai.game.Data.UnitObj(i).X, ai.game.Data.UnitObj(i).Y)

                logText = logText & ai.game.Data.UnitObj(i).Name & " => From Island #" & tmp2.ToString & " => Island #" & tmp1.ToString & " (targetXY=" & ai.game.Data.UnitObj(i).AINavtargetX.ToString & "," & ai.game.Data.UnitObj(i).AINavtargetY.ToString & ")"
                ai.AddLog(logText)
            End If
        Next

        ' The log is written under logName and then emptied.
        ai.WriteLog(logName)
        ai.ClearLog()

    End Sub


End Class
