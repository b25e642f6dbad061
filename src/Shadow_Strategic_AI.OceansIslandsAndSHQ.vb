' Labels each connected landmass with an island id and splits islands into parts seeded from
' groups of hexes held by the regime whose turn it is. It then scores every island from mining,
' locations, population and size. Next it grows two attachment trees over the islands, one over
' all islands and one over friendly ones, by repeatedly linking the cheapest unattached island to
' one already in the tree across zoned sea. The friendly tree, with the remaining all-island nodes
' merged in, becomes iAttach, and sea distances between flagged zones are collected into
' iNeighbours. On maps with little sea or few islands it stops early, leaving empty results and
' setting iNotUsingNavy.
Imports System.Math
Partial Public Class Shadow_Strategic_AI
    ''' <summary>
    ''' Attachment tree used after this method: Id is an island id, Weight the sea distance value it
    ''' was linked by, Data1 the parent island id (0 for the root) and Data2 the tree level; it is
    ''' emptied on the early exit.
    ''' </summary>
    Public iAttach As SimpleList
    ''' <summary>
    ''' One entry per ordered pair of flagged zones joined through zoned sea: Id is the zone, Weight
    ''' the smallest expansion value found and Data1 the other zone; both directions are stored.
    ''' </summary>
    Public iNeighbours As SimpleList


    
    ''' <summary>
    ''' Replaces Me.iMap, Me.iAll, Me.iFriendly, iAttach and iNeighbours and writes a log and
    ''' screenshot under sName. Scratch variables such as X, Y, w, h, k3, x3, y3 and s are reused
    ''' for unrelated values further down, so read each block's own assignment before relying on
    ''' one.
    ''' </summary>
    Sub DoOceansAnalysis_IslandsAndSHQ()
        Dim sName As String = "8000_DoOceansAnalysis_IslandsAndSHQ"
        iNeighbours = New SimpleList
        Dim X, Y, K, x3, y3, k3, w, h, s, X1, Y1, A, otherZoneNr, otherZoneFlag As Integer
        Dim iMapZones As New AIMatrix(ai)
        ' w and h hold the map bounds only until the population block, where they are overwritten;
        ' later loops read MapWidth and MapHeight directly. Bounds are inclusive, so loops run 0
        ' To MapWidth.
        w = data.MapObj(0).MapWidth
        h = data.MapObj(0).MapHeight
        Dim sl As Integer = data.FindLibVar("Zones", "SE_Data")
        For X = 0 To w
            For Y = 0 To h
                iMapZones.Value(X, Y) = data.MapObj(0).HexObj(X, Y).GetHexLibVarValue(sl)
            Next
        Next

        ' Weight per mining type index, used both for hex mining potential (types 1 to 4) and for
        ' mine log entries. Unset indices, such as 6, 11 and 16 to 29, weigh 0, so those types add
        ' nothing.
        Dim mines(29) As Integer
        mines(1) = 10
        mines(2) = 20
        mines(3) = 10
        mines(4) = 10
        mines(5) = 0
        mines(7) = 5
        mines(8) = 20
        mines(9) = 30
        mines(10) = 2
        mines(12) = 30
        mines(13) = 100
        mines(14) = 150
        mines(15) = 5
        ' Location id taken from column 12 of the current regime's row; the mine output of the
        ' matching location counts three times below.
        Dim rowLocId As Integer = CInt(Val(Data.StringListObj(slotRegimes).GetData(0, RegimeId, 12)))
        Dim iLoc As Integer = TGame.HandyFunctionsObj.GetLocationByID(rowLocId)

        ' Fills iMapZones a second time, from the "zones" variable through TGame.Data, so this
        ' read is what later code sees; values above 0 are treated as lying in a zone.
        Dim sl2 As Integer = TGame.Data.FindLibVar("zones", "SE_Data")
        Dim iMapZones2 As New AIMatrix(ai.game.DC2AIObj)
        For X = 0 To TGame.Data.MapObj(0).MapWidth
            For Y = 0 To TGame.Data.MapObj(0).MapHeight
                iMapZones.Value(X, Y) = TGame.Data.MapObj(0).HexObj(X, Y).GetHexLibVarValue(sl2)
            Next
        Next
        ' Sets iMapZones2 to 1 on each land hex that has an on-map sea neighbour lying in a zone.
        For X = 0 To TGame.Data.MapObj(0).MapWidth
            For Y = 0 To TGame.Data.MapObj(0).MapHeight
                If TGame.HandyFunctionsObj.IsHexSea(X, Y, 0) = False Then
                    For K = 1 To 6
                        Dim iCoord As Coordinate = TGame.HandyFunctionsObj.HexNeighbour(X, Y, 0, K)
                        If iCoord.onmap = True Then
                            If iMapZones.Value(iCoord.x, iCoord.y) > 0 Then
                                If TGame.HandyFunctionsObj.IsHexSea(iCoord.x, iCoord.y, 0) = True Then
                                    iMapZones2.Value(X, Y) = 1
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        'ISLAND MATRIX
        Dim iMapIslands As New AIMatrix(ai.game.DC2AIObj)
        Dim iLastIsland As Integer = 0
        Dim bOK As Boolean = True
        Dim iAll As New SimpleList
        Dim iFriendly As New SimpleList
        Dim bigIslandCounter As Integer = 0
        Dim zonedIslandCounter As Integer = 0
        Dim totMapHexes As Integer = 0
        Dim totSeaHexes As Integer = 0
        Dim locSea As Boolean = False
        Dim iValue As Integer = 0
        Dim ownIslHexes As Integer = 0
        Dim otherIslHexes As Integer = 0
        ' Labels land: each pass scans the whole map, and each land hex still below 1 starts a new
        ' id that the expansion call spreads around it. The loop repeats until a pass starts no
        ' new island.
        While bOK = True
            bOK = False
            For x3 = 0 To ai.game.Data.MapObj(0).MapWidth
                For y3 = 0 To ai.game.Data.MapObj(0).MapHeight
                    ' Both totals are counted again on every pass, so they are multiples of the
                    ' true counts, but by the same factor, which leaves the sea percentage
                    ' unchanged. E.g. two passes over 100 hexes with 30 sea give 200 and 60, still
                    ' 30%.
                    totMapHexes += 1
                    If ai.game.HandyFunctionsObj.IsHexSea(x3, y3, 0) = True Then
                        totSeaHexes += 1
                    End If
                    If iMapIslands.Value(x3, y3) < 1 Then
                        If ai.game.HandyFunctionsObj.IsHexSea(x3, y3, 0) = False Then
                            iLastIsland += 1
                            iMapIslands.Value(x3, y3) = iLastIsland
                            iMapIslands.ExpandUniquesValuesForAnyRegime(9999, False, -1)
                            bOK = True
                            ownIslHexes = 0
                            otherIslHexes = 0
                            ' Counts the new island's hexes, split by whether each belongs to the
                            ' regime whose turn it is.
                            For X = 0 To ai.game.Data.MapObj(0).MapWidth
                                For Y = 0 To ai.game.Data.MapObj(0).MapHeight
                                    If iMapIslands.Value(X, Y) = iLastIsland Then
                                        If ai.game.Data.MapObj(0).HexObj(X, Y).Regime = ai.game.Data.Turn Then
                                            ownIslHexes += 1
                                        Else
                                            otherIslHexes += 1
                                        End If
                                    End If
                                Next
                            Next
                            ' iAll keeps total hexes in Data1; iFriendly keeps own hexes in both
                            ' Data1 and Data5, with Data5 later marking islands that hold own
                            ' hexes. Weights start at 0 and are built up below.
                            iAll.Add(iLastIsland, 0, ownIslHexes + otherIslHexes, 0, 0, 0, 0, True, False)
                            iFriendly.Add(iLastIsland, 0, ownIslHexes, 0, 0, 0, ownIslHexes, True, False)
                            ' Only islands whose first hex lies in a zone count, and
                            ' bigIslandCounter only counts those larger than 4 hexes.
                            If iMapZones.Value(x3, y3) > 0 Then
                                zonedIslandCounter += 1
                                If ownIslHexes + otherIslHexes > 4 Then
                                    bigIslandCounter += 1
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End While


        Dim iNotUsingNavy As Boolean = False
        ' Here iLastIsland equals the number of islands. E.g. 4 islands of which only 2 are zoned
        ' and above 4 hexes stop navy use, as does a map with 15% sea (CInt of the percentage) and
        ' 3 islands.
        If bigIslandCounter < 3 And iLastIsland < 5 Then iNotUsingNavy = True
        iValue = CInt((totSeaHexes * 100) / totMapHexes)
        If iValue < 20 And iLastIsland < 4 Then iNotUsingNavy = True


        ' iLast freezes the count of original islands, since iLastIsland keeps growing as islands
        ' are split.
        Dim iLast As Integer = iLastIsland
        Dim iMapIslands_Analysis As New AIMatrix(ai.game.DC2AIObj)
        Dim iPos As Integer = 0
        ' Puts a part number on each hex of the regime whose turn it is that has none yet, spreads
        ' it over same-regime hexes inside the island mask, then extends the parts over the
        ' remaining land.
        For X = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For Y = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                If ai.game.Data.MapObj(0).HexObj(X, Y).Regime = ai.game.Data.Turn And iMapIslands_Analysis.Value(X, Y) = 0 Then
                    iPos += 1
                    iMapIslands_Analysis.Value(X, Y) = iPos
                    iMapIslands_Analysis.ExpandValueForSameRegimeWithinMask(iMapIslands, 9999)
                End If
            Next
        Next
        iMapIslands_Analysis.ExpandValueForAnyRegimeWithinMask(iMapIslands, 9999)
        ' Splits each original island by part: every distinct part number on it gets a fresh
        ' island id, its hexes are relabelled and their counts move from the old entry to the new
        ' one. Hexes with part 0 keep the original id, so an island with no part numbers stays
        ' whole.
        For k3 = 1 To iLast
            Dim iSL As New SimpleList
            For x3 = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
                For y3 = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                    If iMapIslands_Analysis.Value(x3, y3) > 0 And iMapIslands.Value(x3, y3) = k3 Then
                        ' AddWeight gathers one entry per distinct part number found on island k3.
                        iSL.AddWeight(iMapIslands_Analysis.Value(x3, y3), 1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            Next
            If iSL.Counter > 0 Then
                For X = 1 To iSL.Counter
                    iLastIsland += 1
                    ownIslHexes = 0
                    otherIslHexes = 0
                    ' Example: island 3 of 12 hexes, with part 1 on 7 hexes, part 2 on 5 and
                    ' iLastIsland at 5, becomes islands 6 and 7, and entry 3 drops to 0 hexes in
                    ' Data1.
                    For X1 = 0 To ai.game.Data.MapObj(0).MapWidth
                        For Y1 = 0 To ai.game.Data.MapObj(0).MapHeight
                            If iMapIslands.Value(X1, Y1) = k3 Then
                                If iMapIslands_Analysis.Value(X1, Y1) = iSL.Id(X) Then
                                    If ai.game.Data.MapObj(0).HexObj(X1, Y1).Regime = ai.game.Data.Turn Then
                                        ownIslHexes += 1
                                    Else
                                        otherIslHexes += 1
                                    End If
                                    iMapIslands.Value(X1, Y1) = iLastIsland
                                End If
                            End If
                        Next
                    Next
                    iAll.Add(iLastIsland, 0, ownIslHexes + otherIslHexes, 0, 0, 0, 0, True, False)
                    iFriendly.Add(iLastIsland, 0, ownIslHexes, 0, 0, 0, ownIslHexes, True, False)
                    'sottrae
                    iPos = iAll.FindNr(k3, -1, -1, -1, -1, -1)
                    iAll.Data1(iPos) -= (ownIslHexes + otherIslHexes)
                    iPos = iFriendly.FindNr(k3, -1, -1, -1, -1, -1)
                    iFriendly.Data1(iPos) -= (ownIslHexes)
                    iFriendly.Data5(iPos) -= (ownIslHexes)
                Next
            End If
        Next

        ' The screenshot records the split island map before any early exit.
        ai.Screenshot(sName & "_IslandMatrix", iMapIslands.Value, True, 0, 0)
        ' The early exit leaves an empty tree and a fresh matrix; iNeighbours stays as the empty
        ' list created at the start.
        If iNotUsingNavy = True Then
            Me.iAttach = New SimpleList
            Me.iMap = New AIMatrix(DrawMod.TGame.DC2AIObj)
            Me.iNotUsingNavy = True
            Exit Sub
        End If


        Dim SlMiningType As Integer = data.FindLibVar("miningType", "SE_Data")
        Dim SlMiningBase As Integer = data.FindLibVar("miningEase", "SE_Data")
        Dim SlMiningPossibleReserves As Integer = data.FindLibVar("miningReserve", "SE_Data")
        Dim hexMiningType As Integer
        ' Scores every island hex into its island's Weight. Both lists hold every island id, since
        ' each add above goes to both, so both FindNr calls match. iFriendly only gains when the
        ' scored hex, or for mine logs the location's hex, belongs to the current regime.
        For X = 0 To ai.game.Data.MapObj(0).MapWidth
            For Y = 0 To ai.game.Data.MapObj(0).MapHeight
                If iMapIslands.Value(X, Y) > 0 Then
                    Dim allPos As Integer = iAll.FindNr(iMapIslands.Value(X, Y), -1, -1, -1, -1, -1)
                    Dim friendlyPos As Integer = iFriendly.FindNr(iMapIslands.Value(X, Y), -1, -1, -1, -1, -1)

                    hexMiningType = data.MapObj(0).HexObj(X, Y).GetHexLibVarValue(SlMiningType)
                    If hexMiningType > 0 And hexMiningType < 5 Then
                        ' Mining potential: ease times reserves capped at 9000, scaled by the type
                        ' weight over 500. E.g. ease 3, reserve 2000 and type 2 (weight 20) give
                        ' 6000 × 20 / 500 = 240, also summed into Data3.
                        K = data.MapObj(0).HexObj(X, Y).GetHexLibVarValue(SlMiningBase) _
                            * min(9000, data.MapObj(0).HexObj(X, Y).GetHexLibVarValue(SlMiningPossibleReserves))
                        K = CInt(K * mines(hexMiningType) / 500)
                        iAll.Weight(allPos) += K
                        iAll.Data3(allPos) += K
                        If data.MapObj(0).HexObj(X, Y).Regime = data.Turn Then
                            iFriendly.Weight(friendlyPos) += K
                        End If
                    End If


                    If ai.game.Data.MapObj(0).HexObj(X, Y).Location > -1 Then
                        k3 = ai.game.Data.MapObj(0).HexObj(X, Y).Location
                        For s = 0 To ai.game.Data.LocObj(k3).LogCounter
                            '104 = mine
                            If ai.game.Data.LocObj(k3).LogType(s) = 104 Then
                                ' x3 is a type index into mines and y3 an amount, giving y3 ×
                                ' mines(x3), three times that in total at the regime's own
                                ' location. E.g. y3 = 4 with type 9 (weight 30) gives 120, or 360
                                ' there.
                                x3 = ai.game.Data.LocObj(k3).LogData1(s)
                                y3 = ai.game.Data.LocObj(k3).LogData3(s)
                                If x3 > 0 And y3 > 0 Then
                                    K = y3 * mines(x3)
                                    If K > 0 Then
                                        If iLoc = k3 Then K += (y3 * mines(x3) * 2)
                                        iAll.Weight(allPos) += K
                                        If ai.game.Data.MapObj(0).HexObj(ai.game.Data.LocObj(k3).X, ai.game.Data.LocObj(k3).Y).Regime = ai.game.Data.Turn Then iFriendly.Weight(friendlyPos) += K
                                    End If
                                End If
                            End If
                        Next
                        ' Each location adds 100, or 300 when the current regime holds its hex.
                        K = 100
                        If ai.game.Data.MapObj(0).HexObj(X, Y).Regime = ai.game.Data.Turn Then K = 300
                        iAll.Weight(allPos) += K
                        If ai.game.Data.MapObj(0).HexObj(X, Y).Regime = ai.game.Data.Turn Then iFriendly.Weight(friendlyPos) += K
                    End If

                    ' Each island hex also adds 30 if own, else 10.
                    If ai.game.Data.MapObj(0).HexObj(X, Y).Regime = ai.game.Data.Turn Then K = 30 Else K = 10
                    iAll.Weight(allPos) += K
                    If ai.game.Data.MapObj(0).HexObj(X, Y).Regime = ai.game.Data.Turn Then iFriendly.Weight(friendlyPos) += K
                End If
            Next
        Next

        ' Adds population for each zone row whose column 6 names a location on a zoned island hex:
        ' pop + worker + freefolk / 3, times 10, into Weight and Data2. E.g. 50, 30 and 30 give
        ' (50 + 30 + 10) × 10 = 900.
        For s = 0 To data.StringListObj(slotZones).Length
            rowLocId = CInt(Val(Data.StringListObj(slotZones).Data(s, 6)))
            If rowLocId > 0 Then
                k3 = ai.game.HandyFunctionsObj.GetLocationByID(rowLocId)
                If k3 > -1 Then
                    X = Data.LocObj(k3).X
                    Y = Data.LocObj(k3).Y
                    If iMapIslands.Value(X, Y) > 0 And iMapZones.Value(X, Y) > 0 Then

                        Dim allPos As Integer = iAll.FindNr(iMapIslands.Value(X, Y), -1, -1, -1, -1, -1)
                        Dim friendlyPos As Integer = iFriendly.FindNr(iMapIslands.Value(X, Y), -1, -1, -1, -1, -1)

                        ' The pop, worker and freefolk values are looked up in the zone key list
                        ' by this hex's zone number; w and h no longer hold the map size after
                        ' this.
                        K = CInt(Val(Data.StringListObj(slotZoneKeys).GetData2(0, iMapZones.Value(X, Y), 1, "pop", 2)))
                        w = CInt(Val(Data.StringListObj(slotZoneKeys).GetData2(0, iMapZones.Value(X, Y), 1, "worker", 2)))
                        h = CInt(Val(Data.StringListObj(slotZoneKeys).GetData2(0, iMapZones.Value(X, Y), 1, "freefolk", 2)) / 3)
                        k3 = K + w + h
                        k3 *= 10

                        iAll.Weight(allPos) += k3
                        iAll.Data2(allPos) += k3

                        If ai.game.Data.MapObj(0).HexObj(X, Y).Regime = ai.game.Data.Turn Then iFriendly.Weight(friendlyPos) += k3

                    End If
                End If
            End If
        Next


        ' When no island holds people, every island's share is 0.
        Dim iPopTotal As Integer = 0
        For s = 0 To iAll.Counter
            iPopTotal += iAll.Data2(s)
        Next
        ' Normalises each Weight: keeps the raw sum in Data4, divides by (10 × fourth root of hex
        ' count)^0.75, then multiplies by the square root of the population share in percent plus
        ' 1. E.g. raw 5000 on 16 hexes: w = 20, 20^0.75 ≈ 9.46, giving 529; a 24% share gives h =
        ' 25, so 529 × 5 = 2645.
        For s = 0 To iAll.Counter
            Y = iAll.Weight(s)
            iAll.Data4(s) = Y
            w = iAll.Data1(s)
            w = CInt(10 * Math.Sqrt(Math.Sqrt(w)))
            Y = CInt(Y / (w ^ 0.75))
            If iPopTotal > 0 Then h = CInt(100 * iAll.Data2(s) / iPopTotal) + 1 Else h = 1
            Y = CInt(Y * Math.Sqrt(h))
            iAll.Weight(s) = Y
        Next
        ' Islands holding own hexes take the larger of their normalised weight and their
        ' unnormalised friendly weight.
        For s = 0 To iFriendly.Counter
            If iFriendly.Data5(s) > 0 Then
                Y = iAll.FindNr(iFriendly.Id(s), -1, -1, -1, -1, -1)
                If Y > -1 Then
                    iAll.Weight(Y) = max(iAll.Weight(Y), iFriendly.Weight(s))
                End If
            End If
        Next

        Dim allIslandNodes As New SimpleList
        Dim friendlyIslandNodes As New SimpleList
        ' After pruning and the reverse sort, entry 0 of each list is the island used as the tree
        ' root below.
        iAll.removeWeight0orLower()
        iAll.ReverseSortHighSpeed(False)
        iFriendly.removeWeight0orLower()
        iFriendly.ReverseSortHighSpeed(False)

        ' Copy of the island map with sea outside every zone set to 999999; zoned sea is marked 1
        ' in iMap, a local that hides Me.iMap for the rest of this method. iRequiredOceansNR ends
        ' as the highest island id and sizes the per-island arrays.
        Dim iRequiredOceans As AIMatrix = iMapIslands.Clone
        Dim iRequiredOceansNR As Integer = 0

        Dim iMap As New AIMatrix(ai)

        For X = 0 To ai.game.Data.MapObj(0).MapWidth
            For Y = 0 To ai.game.Data.MapObj(0).MapHeight
                If iMapIslands.Value(X, Y) < 1 Then
                    If iMapZones.Value(X, Y) < 1 Then
                        iRequiredOceans.Value(X, Y) = 999999
                    Else
                        iMap.Value(X, Y) = 1
                    End If
                Else
                    If iMapIslands.Value(X, Y) > iRequiredOceansNR Then iRequiredOceansNR = iMapIslands.Value(X, Y)
                End If
            Next
        Next

        ' Per-island cache of sea distance matrices. Each depends only on the island id,
        ' iRequiredOceans and iMap, none of which change later, so it is reused across rounds and
        ' both tree cases.
        Dim iVisitedOceans(iRequiredOceansNR + 5) As AIMatrix
        Dim iVisitedOceansdone(iRequiredOceansNR + 5) As Boolean


        Dim iCase As Integer = 1
        Dim iLis, iLis2 As SimpleList
        ' Case 1 builds the tree over all islands into allIslandNodes, case 2 over friendly
        ' islands into friendlyIslandNodes; iLis is the tree being grown and iLis2 the candidate
        ' list.
        While iCase < 3

            If iCase = 1 Then iLis = allIslandNodes : iLis2 = iAll
            If iCase = 2 Then iLis = friendlyIslandNodes : iLis2 = iFriendly

            If iLis2.Counter > -1 Then

                ' The all-islands tree is rooted at the top friendly island when there is one, so
                ' both trees share a root; the root gets parent 0 and level 1 in Data2.
                If iCase = 1 And iFriendly.Counter > -1 Then
                    iLis.Add(iFriendly.Id(0), 0, 0, 1, 0, 0, 0, True, False)
                Else
                    iLis.Add(iLis2.Id(0), 0, 0, 1, 0, 0, 0, True, False)
                End If

                Dim readCycle As Boolean = True
                ' Grows the tree one island per round: each candidate not yet in the tree is
                ' costed against every tree island its sea matrix reaches, the cheapest pair over
                ' all candidates is added, and rounds repeat until none is found. The cost arrays
                ' are rebuilt each round, as new nodes change what can be reached.
                While readCycle = True
                    readCycle = False

                    Dim iNewLis As New SimpleList
                    Dim iDistancesActual As Integer(,) = New Integer(iRequiredOceansNR + 10, iRequiredOceansNR + 10) {}
                    Dim iDistancesVia As Integer(,) = New Integer(iRequiredOceansNR + 10, iRequiredOceansNR + 10) {}

                    For s = 0 To iLis2.Counter
                        Dim ic As Integer = iLis2.Id(s)
                        If iLis.FindNr(ic, -1, -1, -1, -1, -1) = -1 Then

                            Dim iVisitedOcea As AIMatrix
                            ' Builds ic's matrix through a chain of AIMatrix operations on
                            ' iRequiredOceans and iMap; below, a positive value on a hex is read
                            ' as the travel distance from ic to that hex.
                            If iVisitedOceansdone(ic) = False Then
                                iVisitedOcea = iRequiredOceans.Clone
                                iVisitedOcea.SetAllValuesNotValueXTo(0, ic)
                                iVisitedOcea.ExpandUniquesValuesForAnyRegime(0, True, -1)
                                iVisitedOcea.SetAllValuesSubtractWith(iRequiredOceans)
                                iVisitedOcea.SetValueXToValueY(ic, 1)
                                iVisitedOcea.SetAllValuesNotValueXTo(0, 1)
                                iVisitedOcea.AddValueForAnyRegimeWithinMask(iMap, 99, False)
                                iVisitedOcea.ExpandAndAddValueForAnyRegime(1, False, 9999, False)


                                iVisitedOceansdone(ic) = True
                                iVisitedOceans(ic) = iVisitedOcea
                            Else
                                iVisitedOcea = iVisitedOceans(ic)
                            End If


                            If iLis.Counter > -1 Then

                                ' treeIndexById maps island id to tree index (-1 when not in the
                                ' tree); treeLevelById maps it to tree level.
                                Dim treeIndexById As Integer() = New Integer(Math.Max(iLastIsland + 10, iLis.getHighestId())) {}
                                Dim treeLevelById As Integer() = New Integer(Math.Max(iLastIsland + 10, iLis.getHighestId())) {}


                                ' Ids not in the tree stay at -1 and are skipped; the arrays cover
                                ' both island ids and the highest tree id.
                                For X = 0 To treeIndexById.GetUpperBound(0)
                                    treeIndexById(X) = -1
                                Next
                                For X = 0 To iLis.Counter
                                    treeIndexById(iLis.Id(X)) = X
                                    treeLevelById(iLis.Id(X)) = iLis.Data2(X)
                                Next


                                Dim hexPositionBest As Integer = -1
                                Dim hexposBestV2 As Integer = -1

                                For X = 0 To ai.game.Data.MapObj(0).MapWidth
                                    For Y = 0 To ai.game.Data.MapObj(0).MapHeight
                                        ' Only hexes of other islands already in the tree are
                                        ' costed.
                                        If iVisitedOcea.Value(X, Y) > 0 Then
                                            If iMapIslands.Value(X, Y) > 0 Then
                                                If iMapIslands.Value(X, Y) <> ic Then

                                                    Dim reachedIslandId As Integer = iMapIslands.Value(X, Y)
                                                    If treeIndexById(reachedIslandId) > -1 Then
                                                        Dim Value As Integer = treeLevelById(reachedIslandId)

                                                        ' Cost grows with the reached island's level L:
                                                        ' distance d up to a free range (32, 20, 12, 8, 4, 2
                                                        ' for levels 1 to 6, then 0) costs L² × d, and each
                                                        ' unit beyond it adds L² × 1000. E.g. level 2 at d =
                                                        ' 25 costs 5 × 4 × 1000 + 4 × 25 = 20100, but at d =
                                                        ' 15 only 60.
                                                        If Value = 1 Then
                                                            K = Math.Max(0, iVisitedOcea.Value(X, Y) - 32) * Value * Value * 1000 + iVisitedOcea.Value(X, Y)
                                                        Else
                                                            If Value = 2 Then
                                                                K = Math.Max(0, iVisitedOcea.Value(X, Y) - 20) * Value * Value * 1000 + Value * Value * iVisitedOcea.Value(X, Y)
                                                            Else
                                                                If Value = 3 Then
                                                                    K = Math.Max(0, iVisitedOcea.Value(X, Y) - 12) * Value * Value * 1000 + Value * Value * iVisitedOcea.Value(X, Y)
                                                                Else
                                                                    If Value = 4 Then
                                                                        K = Math.Max(0, iVisitedOcea.Value(X, Y) - 8) * Value * Value * 1000 + Value * Value * iVisitedOcea.Value(X, Y)
                                                                    Else
                                                                        If Value = 5 Then
                                                                            K = Math.Max(0, iVisitedOcea.Value(X, Y) - 4) * Value * Value * 1000 + Value * Value * iVisitedOcea.Value(X, Y)
                                                                        Else
                                                                            If Value = 6 Then
                                                                                K = Math.Max(0, iVisitedOcea.Value(X, Y) - 2) * Value * Value * 1000 + Value * Value * iVisitedOcea.Value(X, Y)
                                                                            Else
                                                                                K = Math.Max(0, iVisitedOcea.Value(X, Y) - 0) * Value * Value * 1000 + Value * Value * iVisitedOcea.Value(X, Y)
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If


                                                        ' w is the candidate's hex count and h the reached
                                                        ' island's (FindData column 1 is Data1). Larger
                                                        ' targets cost less: more than twice w × 0.75, above
                                                        ' w × 1, above w / 2 × 2, above w / 4 × 4, else × 8.
                                                        ' E.g. w = 40, h = 15: 60 > 40, so × 4.
                                                        w = iLis2.Data1(s)
                                                        h = iLis2.FindData(reachedIslandId, 1)

                                                        If h / 2 > w Then
                                                            K = CInt(K * 0.75)
                                                        Else
                                                            If h > w Then
                                                                K = K * 1
                                                            Else
                                                                If h * 2 > w Then
                                                                    K = K * 2
                                                                Else
                                                                    If h * 4 > w Then
                                                                        K = K * 4
                                                                    Else
                                                                        K = K * 8
                                                                    End If
                                                                End If
                                                            End If
                                                        End If


                                                        ' A cell of 0 means unset, so the first cost is
                                                        ' stored and later ones only when lower; the via
                                                        ' value is the distance at that cheapest hex.
                                                        If iDistancesActual(ic, reachedIslandId) < 1 Then
                                                            iDistancesActual(ic, reachedIslandId) = K
                                                            iDistancesVia(ic, reachedIslandId) = iVisitedOcea.Value(X, Y)
                                                        Else
                                                            If K < iDistancesActual(ic, reachedIslandId) Then
                                                                iDistancesActual(ic, reachedIslandId) = K
                                                                iDistancesVia(ic, reachedIslandId) = iVisitedOcea.Value(X, Y)
                                                            End If
                                                        End If
                                                    End If

                                                End If

                                            End If
                                        End If
                                    Next
                                Next

                            End If


                        End If
                    Next

                    'chooseTheBest
                    Dim iBestId As Integer = -1
                    Dim bestCost As Integer = 999999
                    Dim iBestVia As Integer
                    Dim iBestTarget As Integer


                    ' Picks the lowest positive cost with a positive via; strict less-than sends
                    ' ties to the lowest candidate id, then the lowest target id, and costs of
                    ' 999999 or more are never picked.
                    For X = 1 To iRequiredOceansNR
                        For Y = 1 To iRequiredOceansNR
                            If iDistancesActual(X, Y) < bestCost And iDistancesActual(X, Y) > 0 And iDistancesVia(X, Y) > 0 Then
                                iBestId = X
                                iBestTarget = Y
                                bestCost = iDistancesActual(X, Y)
                                iBestVia = iDistancesVia(X, Y)
                            End If
                        Next
                    Next

                    If iBestId > -1 Then
                        Dim newNodeId As Integer = iBestId
                        Dim parentNodeId As Integer = iBestTarget

                        ' The new node sits one level below its parent, with the via distance as
                        ' Weight and the parent id in Data1.
                        K = iLis.FindData(parentNodeId, 2) + 1
                        iLis.Add(newNodeId, iBestVia, parentNodeId, K, 0, 0, 0, True, False)

                        readCycle = True 'keep found this loop to see if i can set an other node
                    End If
                End While

            End If

            If iCase = 1 Then allIslandNodes = iLis.Clone
            If iCase = 2 Then friendlyIslandNodes = iLis.Clone
            iCase += 1
        End While
        ' iAttach starts as the friendly tree.
        Me.iMap = iMapIslands.Clone
        iAttach = friendlyIslandNodes.Clone
        Me.iAll = iAll.Clone
        Me.iFriendly = iFriendly.Clone
        ' iCentralOcean becomes the id of the last friendly node with parent 0, or stays -1 when
        ' that tree is empty; in that case all-island nodes are copied with their own parents.
        Dim iCentralOcean As Integer = -1

        For K = 0 To iAttach.Counter
            If iAttach.Data1(K) = 0 Then
                iCentralOcean = iAttach.Id(K)
            End If
        Next

        For K = allIslandNodes.Counter To 0 Step -1
            If iAttach.FindNr(allIslandNodes.Id(K), -1, -1, -1, -1, -1) > -1 Then

            Else
                ' allIslandNodes entries missing from iAttach are appended, and parentless ones are
                ' hung under the central node when there is one.
                If allIslandNodes.Data1(K) < 1 And iCentralOcean > -1 Then
                    iAttach.Add(allIslandNodes.Id(K), allIslandNodes.Weight(K), iCentralOcean, allIslandNodes.Data2(K), allIslandNodes.Data3(K), 0, 0, True, False)
                Else
                    iAttach.Add(allIslandNodes.Id(K), allIslandNodes.Weight(K), allIslandNodes.Data1(K), allIslandNodes.Data2(K), allIslandNodes.Data3(K), 0, 0, True, False)
                End If
            End If
        Next

        ' Recomputes levels 1 to 29 from parent links: for each node at level K, every node
        ' already at K + 1 is first moved to K + 2, then that node's children are set to K + 1,
        ' all within the same scan.
        For K = 1 To 29 'levels nr
            For X = 0 To iAttach.Counter
                If iAttach.Data2(X) = K Then
                    For X3 = 0 To iAttach.Counter
                        If iAttach.Data2(X3) = K + 1 Then
                            iAttach.Data2(X3) = K + 2
                        End If
                        If iAttach.Data1(X3) = iAttach.Id(X) Then
                            iAttach.Data2(X3) = K + 1
                        End If
                    Next
                End If
            Next
        Next


        iNeighbours = New SimpleList
        ' Distance arrays are indexed by zone number, so the highest value in column 0 sizes them;
        ' only rows whose column 1 is 1 take part.
        Dim maxZoneNr As Integer = data.StringListObj(slotZones).GetHighestValue(0, False)
        Dim iZonesDistances(maxZoneNr + 10, maxZoneNr + 10) As Integer
        Dim iZonesDistancesCalculated(maxZoneNr + 10, maxZoneNr + 10) As Boolean
        For K = 0 To data.StringListObj(slotZones).Length
            x3 = CInt(Val(data.StringListObj(slotZones).Data(K, 0)))
            y3 = CInt(Val(data.StringListObj(slotZones).Data(K, 1)))
            If y3 = 1 Then
                ' For each flagged zone, marks its hexes, expands across the zoned-sea mask and
                ' keeps, for every other zone, the smallest value seen on that zone's hexes that
                ' are not zoned sea. Here Y is the column and h the row.
                Dim iMatrixZ As New AIMatrix(ai)
                iMatrixZ.SetAllValuesToWithMask(1, iMapZones, x3)
                iMatrixZ.ExpandAndAddValueForAnyRegimeMask(99, iMap, False, 9999, True)
                iMatrixZ.ExpandUniquesValuesForAnyRegime(0, False, -1)
                For Y = 0 To data.MapObj(0).MapWidth
                    For h = 0 To data.MapObj(0).MapHeight
                        If iMapZones.Value(Y, h) > 0 And iMatrixZ.Value(Y, h) > 0 Then
                            If iMapZones.Value(Y, h) <> x3 Then
                                If iMap.Value(Y, h) < 1 Then
                                    If iZonesDistancesCalculated(x3, iMapZones.Value(Y, h)) = False Then
                                        iZonesDistancesCalculated(x3, iMapZones.Value(Y, h)) = True
                                        iZonesDistances(x3, iMapZones.Value(Y, h)) = iMatrixZ.Value(Y, h)
                                    Else
                                        If iZonesDistances(x3, iMapZones.Value(Y, h)) > iMatrixZ.Value(Y, h) Then
                                            iZonesDistances(x3, iMapZones.Value(Y, h)) = iMatrixZ.Value(Y, h)
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Next
                Next
            End If
        Next

        ' Emits each ordered pair of distinct flagged zones that got a distance, so both A to B
        ' and B to A appear when both were reached.
        For K = 0 To data.StringListObj(slotZones).Length
            x3 = CInt(Val(data.StringListObj(slotZones).Data(K, 0)))
            y3 = CInt(Val(data.StringListObj(slotZones).Data(K, 1)))
            If y3 = 1 Then
                For A = 0 To data.StringListObj(slotZones).Length
                    otherZoneNr = CInt(Val(data.StringListObj(slotZones).Data(A, 0)))
                    otherZoneFlag = CInt(Val(data.StringListObj(slotZones).Data(A, 1)))
                    If otherZoneFlag = 1 And x3 <> otherZoneNr Then
                        If iZonesDistancesCalculated(x3, otherZoneNr) = True Then
                            iNeighbours.Add(x3, iZonesDistances(x3, otherZoneNr), otherZoneNr, 0, 0, 0, 0, False, False)
                        End If
                    End If
                Next
            End If
        Next


        'LOGWRITE
        ai.ClearLog()
        ai.AddLog("DoOceansAnalysis_IslandsAndSHQ")
        ai.AddLog("")
        ai.AddLog("All Islands + Production Rating")
        ai.AddLog("")
        For X = 0 To iAll.Counter
            ai.AddLog("Island#" & iAll.Id(X).ToString & " totProd=" & iAll.Weight(X).ToString & ", totHex= " & iAll.Data1(X).ToString & ", Pop=" & iAll.Data2(X).ToString & ", Mining=" & iAll.Data3(X).ToString & ", BeforeHexMod = " & iAll.Data4(X).ToString)
        Next

        ai.AddLog("")
        ai.AddLog("Friendly Islands + Production Rating")
        ai.AddLog("")
        For X = 0 To iFriendly.Counter
            Dim logX As String = "#" & iFriendly.Id(X).ToString & " Prod=" & iFriendly.Weight(X).ToString
            ai.AddLog(logX)
        Next

        ai.AddLog("")
        ai.AddLog("All Islands + Production Rating ")
        ai.AddLog("")
        For X = 0 To iAll.Counter
            Dim logX As String = "#" & iAll.Id(X).ToString & " Prod=" & iAll.Weight(X).ToString
            ai.AddLog(logX)
        Next

        ai.AddLog("")
        ai.AddLog("All Islands NODES")
        ai.AddLog("")
        For X = 0 To allIslandNodes.Counter
            Dim logX As String = "#" & allIslandNodes.Id(X).ToString & " "
            If allIslandNodes.Data2(X) = 1 Then
                logX += ", CENTRAL NODE"
            Else
                logX += " => #" & allIslandNodes.Data1(X).ToString & ", Node Level " & allIslandNodes.Data2(X).ToString
            End If
            logX = logX & ", Dist=" & allIslandNodes.Weight(X).ToString
            ai.AddLog(logX)
        Next

        ai.AddLog("")
        ai.AddLog("Friendly Islands NODES")
        ai.AddLog("")
        For X = 0 To friendlyIslandNodes.Counter
            Dim logX As String = "#" & friendlyIslandNodes.Id(X).ToString & " "
            If friendlyIslandNodes.Data2(X) = 1 Then
                logX += ", CENTRAL NODE"
            Else
                logX += " => #" & friendlyIslandNodes.Data1(X).ToString & ", " & " Node Level " & friendlyIslandNodes.Data2(X).ToString
            End If
            logX = logX & ", Dist=" & friendlyIslandNodes.Weight(X).ToString
            ai.AddLog(logX)
        Next

        ai.AddLog("")
        ai.AddLog("iAttach (Global) NODES")
        ai.AddLog("")
        For X = 0 To Me.iAttach.Counter
            Dim logX As String = "#" & Me.iAttach.Id(X).ToString & " "
            If Me.iAttach.Data2(X) = 1 Then
                logX += ", CENTRAL NODE"
            Else
                logX += " => #" & Me.iAttach.Data1(X).ToString & ", " & " Node Level " & Me.iAttach.Data2(X).ToString
            End If
            logX = logX & ", Dist=" & Me.iAttach.Weight(X).ToString
            ai.AddLog(logX)
        Next

        ai.WriteLog(sName)
        ai.ClearLog()

    End Sub


End Class
