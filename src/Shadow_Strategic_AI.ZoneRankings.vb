' Ranks the map's zones for the strategic AI as food, mining and population targets, and runs the
' ocean analysis steps. Each ranking collects a raw score per zone into a SimpleList keyed by zone
' number: the food and mining lists scan every map hex, and the population list reads the zone
' tables. Asset bonuses from the slotAssets and slotAssetTypes lists are then added.
' Helper_PercentifySL turns the result into rank-based values from 0 to 100, so callers get
' relative positions rather than raw scores.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class Shadow_Strategic_AI
	
	''' <summary>
	''' Flag that DoOceansAnalysis clears before DoOceansAnalysis_IslandsAndSHQ runs; if the flag is
	''' True afterwards, the remaining ocean steps are skipped.
	''' </summary>
	Public iNotUsingNavy As Boolean
	
	
    ''' <summary>
    ''' Scores each zone by the vegetation of its hexes, adjusted by the game's need keys, then adds
    ''' bonuses for assets whose type has a 1 in column 4 or 7, and returns rank percentages.
    ''' </summary>
    Public Function GetZoneFoodRankingList() As SimpleList
        Dim TmpSL As SimpleList ' result SimpleList
        Dim zoneWidth As Integer
        Dim zoneHeight As Integer
        Dim hexZone As Integer
        Dim zonesKey As Integer
        Dim vegetationKey As Integer
        Dim markerWidth As Integer
        Dim markerHeight As Integer
        Dim vegetationType As Integer
        Dim valueTmp As Integer
        Dim i As Integer
        Dim ii As Integer
        Dim iii As Integer
        Dim iNeedForScience As Integer
        Dim iNeedForCash As Integer
        Dim iNeedForMen As Integer
        Dim iFoodInventoryCapacity As Integer

        ' Row 3 holds the science need, row 2 the cash need, row 4 the men need and row 8 the food
        ' inventory capacity, all read from column 2 of the game keys list.
        iNeedForScience = Val(data.StringListObj(slotGameKeys).GetData(0, 3, 2))
        iNeedForCash = Val(data.StringListObj(slotGameKeys).GetData(0, 2, 2))
        iNeedForMen = Val(data.StringListObj(slotGameKeys).GetData(0, 4, 2))
        iFoodInventoryCapacity = Val(data.StringListObj(slotGameKeys).GetData(0, 8, 2))

        TmpSL = New SimpleList

        zoneWidth = data.MapObj(0).MapWidth
        zoneHeight = data.MapObj(0).MapHeight
        zonesKey = data.FindLibVar("Zones", "SE_Data")
        vegetationKey = data.FindLibVar("Vegetation", "SE_Data")
        ' Both bounds are inclusive, so the scan covers columns 0 to MapWidth and rows 0 to
        ' MapHeight.
        For markerWidth = 0 To zoneWidth
            For markerHeight = 0 To zoneHeight
                hexZone = data.MapObj(0).HexObj(markerWidth, markerHeight).GetHexLibVarValue(zonesKey)
                ' Hexes whose zone value is 0 or negative do not count toward any zone.
                If hexZone > 0 Then
                    vegetationType = data.MapObj(0).HexObj(markerWidth, markerHeight).GetHexLibVarValue(vegetationKey)

                    ' Vegetation types 4 to 8 give 100, 200, 200, 300 and 300, and every other
                    ' type gives 10.
                    valueTmp = 10
                    If vegetationType = 4 Then
                        valueTmp = 100
                    End If
                    If vegetationType = 5 Then
                        valueTmp = 200
                    End If
                    If vegetationType = 6 Then
                        valueTmp = 200
                    End If
                    If vegetationType = 7 Then
                        valueTmp = 300
                    End If
                    If vegetationType = 8 Then
                        valueTmp = 300
                    End If

                    ' With capacity 1, the cash factor is applied first and the science factor is
                    ' applied to that result. For example, vegetation 7 gives 300, a cash need of
                    ' 3 gives 90 and a science need of 2 gives 54; a need of 4 in either key makes
                    ' the hex worth 0.
                    If iFoodInventoryCapacity = 1 Then
                        If iNeedForCash = 4 Then
                            valueTmp = 0
                        End If
                        If iNeedForCash = 3 Then
                            ' The scaled Double is rounded back to an Integer when it is assigned.
                            valueTmp = Val(valueTmp * 0.3)
                        End If
                        If iNeedForCash = 2 Then
                            valueTmp = Val(valueTmp * 0.6)
                        End If
                        If iNeedForCash = 1 Then
                            valueTmp = Val(valueTmp * 0.9)
                        End If
                        If iNeedForScience = 4 Then
                            valueTmp = 0
                        End If
                        If iNeedForScience = 3 Then
                            valueTmp = Val(valueTmp * 0.3)
                        End If
                        If iNeedForScience = 2 Then
                            valueTmp = Val(valueTmp * 0.6)
                        End If
                        If iNeedForScience = 1 Then
                            valueTmp = Val(valueTmp * 0.9)
                        End If

                    End If

                    ' Capacity 3 scales by the men need instead, and any other capacity leaves the
                    ' vegetation value unchanged.
                    If iFoodInventoryCapacity = 3 Then
                        If iNeedForMen = 4 Then
                            valueTmp = 0
                        End If
                        If iNeedForMen = 3 Then
                            valueTmp = Val(valueTmp * 0.3)
                        End If
                        If iNeedForMen = 2 Then
                            valueTmp = Val(valueTmp * 0.6)
                        End If
                        If iNeedForMen = 1 Then
                            valueTmp = Val(valueTmp * 0.9)
                        End If
                    End If

                    ' Weight collects the summed hex value for the zone and Data1 counts the
                    ' zone's hexes; a new zone is added with a count of 1.
                    ii = TmpSL.FindNr(hexZone, -1, -1, -1, -1, -1)
                    If ii = -1 Then
                        TmpSL.Add(hexZone, valueTmp, 1, 0, 0, 0, 0, True, False)
                    Else
                        TmpSL.Weight(ii) += valueTmp
                        TmpSL.Data1(ii) += 1
                    End If
                End If
            Next
        Next

        ' Dividing by the count and multiplying by its square root leaves sum divided by the
        ' square root of the count. For example, 4 hexes worth 100 each give 400 / 4 × 2 = 200, so
        ' larger zones score higher but less than in proportion.
        For i = 0 To TmpSL.Counter Step 1
            If TmpSL.Data1(i) > 0 Then
                TmpSL.Weight(i) = TmpSL.Weight(i) / TmpSL.Data1(i) * Math.Sqrt(TmpSL.Data1(i))
            End If
        Next



        ' Column 0 of each asset row is read as a zone number and column 1 as a row of the asset
        ' types list; markerWidth and markerHeight are reused to hold them.
        For i = 0 To data.StringListObj(slotAssets).Length Step 1
            markerWidth = Val(data.StringListObj(slotAssets).Data(i, 0))
            markerHeight = Val(data.StringListObj(slotAssets).Data(i, 1))

            ii = Val(data.StringListObj(slotAssetTypes).GetData(0, markerHeight, 4))
            iii = Val(data.StringListObj(slotAssetTypes).GetData(0, markerHeight, 7))
            If ii = 1 Or iii = 1 Then
                ' Each qualifying asset adds 100 to its zone after the size scaling, so the bonus
                ' is not averaged.
                TmpSL.AddWeight(markerWidth, 100, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next

        ' Only the order of the final weights survives this call.
        TmpSL = Helper_PercentifySL(TmpSL)

        Return TmpSL

    End Function

    ''' <summary>
    ''' Replaces each entry's weight with a value from 0 to 100 based on the entry's position after
    ''' sorting. The original weights only decide the order, and the same list object is changed and
    ''' returned.
    ''' </summary>
    Public Function Helper_PercentifySL(ByRef SL As SimpleList) As SimpleList
        Dim highestValue As Integer
        Dim second As Integer

        Dim i As Integer

        ' The ranks follow whatever order SimpleList.Sort leaves, so the first sorted entry gets 0
        ' and the last gets 100.
        SL.Sort()


        second = 0
        highestValue = 100

        ' Middle entries get 100 × (i + 1) / (Counter + 2). With Counter 3 (four entries) the
        ' values are 0, 40, 60 and 100. When Counter is below 0 the loop does not run.
        For i = 0 To SL.Counter Step 1
            If SL.Counter > 0 Then
                If i = 0 Then
                    SL.Data1(i) = second
                Else
                    If i = SL.Counter Then
                        SL.Data1(i) = highestValue
                    Else
                        SL.Data1(i) = second + (((highestValue - second) * (i + 1)) / (SL.Counter + 2))
                    End If
                End If
            Else
                ' With Counter 0, the single entry gets the midpoint, 50.
                SL.Data1(i) = ((second + highestValue) / 2)
            End If
        Next i
        For i = 0 To SL.Counter Step 1
            ' Data1 is used as scratch space, so any counts stored there by the caller are
            ' overwritten.
            SL.Weight(i) = SL.Data1(i)
        Next i

        Return SL

    End Function


    ''' <summary>
    ''' Scales each weight to its share of the sum of all weights, as a percentage; weights 1 and 3
    ''' become 25 and 75.
    ''' </summary>
    Public Function Helper_PercentifySL_Real(ByRef SL As SimpleList) As SimpleList
        Dim highestValue As Integer
        Dim ValueSum As Integer

        Dim i As Integer

        highestValue = 0
        ValueSum = 0
        For i = 0 To SL.Counter Step 1
            If SL.Weight(i) > highestValue Then
                highestValue = SL.Weight(i)
            End If
            ValueSum += SL.Weight(i)
        Next i

        For i = 0 To SL.Counter Step 1
            SL.Weight(i) = ((SL.Weight(i) * 100) / ValueSum)
        Next i

        Return SL

    End Function

    ''' <summary>
    ''' Scores each zone for one mining type, subSubType, from the hexes' ease and reserve. It can
    ''' also add scavenge value, island tile value for type 5, and a bonus for matching mining
    ''' assets, then returns rank percentages.
    ''' </summary>
    Public Function GetZoneMineRankingList(ByVal subSubType As Integer, ByVal allowScavenge As Boolean) As SimpleList
        Dim assetTypeCol4 As Integer
        Dim assetTypeCol7 As Integer
        Dim assetMiningType As Integer
        Dim TmpSL As SimpleList ' result SimpleList
        Dim zoneWidth As Integer
        Dim zoneHeight As Integer
        Dim hexZoneNr As Integer
        Dim zonesLibKey As Integer
        Dim zoneMiningTypeKey As Integer
        Dim zoneMiningEaseKey As Integer
        Dim zoneMiningReserveKey As Integer
        Dim zoneMiningZScavengeKey As Integer
        Dim zoneMiningType As Integer
        Dim zoneMiningEase As Integer
        Dim zoneMiningReserve As Integer
        Dim zoneMiningZScavenge As Integer
        Dim markerWidth As Integer
        Dim markerHeight As Integer
        Dim valueTmp As Integer
        Dim i As Integer
        Dim ii As Integer
        Dim iNeedForScience As Integer
        Dim iNeedForCash As Integer
        Dim iNeedForMen As Integer
        Dim iFoodInventoryCapacity As Integer

        Dim islandLayerSLID As Integer
        Dim islandTile As Integer

        ' These game keys are the same four that the food list reads.
        iNeedForScience = Val(data.StringListObj(slotGameKeys).GetData(0, 3, 2))
        iNeedForCash = Val(data.StringListObj(slotGameKeys).GetData(0, 2, 2))
        iNeedForMen = Val(data.StringListObj(slotGameKeys).GetData(0, 4, 2))
        iFoodInventoryCapacity = Val(data.StringListObj(slotGameKeys).GetData(0, 8, 2))

        ' This resolves the SE_Data string list with ID 362, which is read below for island tile
        ' values per landscape type.
        islandLayerSLID = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 362, 0, 0))
        TmpSL = New SimpleList

        zoneWidth = data.MapObj(0).MapWidth
        zoneHeight = data.MapObj(0).MapHeight
        zonesLibKey = data.FindLibVar("Zones", "SE_Data")
        zoneMiningTypeKey = data.FindLibVar("MiningType", "SE_Data")
        zoneMiningEaseKey = data.FindLibVar("MiningEase", "SE_Data")
        zoneMiningReserveKey = data.FindLibVar("MiningReserve", "SE_Data")
        zoneMiningZScavengeKey = data.FindLibVar("Scavenge", "SE_Data")
        For markerWidth = 0 To zoneWidth
            For markerHeight = 0 To zoneHeight
                ' Unlike the food list, no zone filter is applied here, so any hex whose zone
                ' value is 0 adds to an entry with id 0.
                hexZoneNr = data.MapObj(0).HexObj(markerWidth, markerHeight).GetHexLibVarValue(zonesLibKey)
                zoneMiningType = data.MapObj(0).HexObj(markerWidth, markerHeight).GetHexLibVarValue(zoneMiningTypeKey)
                zoneMiningEase = data.MapObj(0).HexObj(markerWidth, markerHeight).GetHexLibVarValue(zoneMiningEaseKey)
                zoneMiningReserve = data.MapObj(0).HexObj(markerWidth, markerHeight).GetHexLibVarValue(zoneMiningReserveKey)
                zoneMiningZScavenge = data.MapObj(0).HexObj(markerWidth, markerHeight).GetHexLibVarValue(zoneMiningZScavengeKey)

                valueTmp = 0

                If zoneMiningType = subSubType Then
                    ' The value is ease × 10, scaled by a reserve capped at 10000. For example,
                    ' ease 5 with reserve 20000 gives 50, and with reserve 5000 it gives 25; the
                    ' value is stored times 10.
                    valueTmp = (((((100 * zoneMiningEase) / 10) * System.Math.Min(10000, zoneMiningReserve)) / 10000))
                    If valueTmp > 0 Then
                        ii = TmpSL.FindNr(hexZoneNr, -1, -1, -1, -1, -1)
                        If ii = -1 Then
                            TmpSL.Add(hexZoneNr, (valueTmp * 10), 10, 0, 0, 0, 0, True, False)
                        Else
                            TmpSL.Weight(ii) += (valueTmp * 10)
                            TmpSL.Data1(ii) += 10
                        End If
                    End If
                ElseIf zoneMiningZScavenge > 0 And allowScavenge = True Then
                    ' Scavenge only counts on hexes whose mining type does not match, and only
                    ' when allowScavenge is set. It yields 0 to 10, for example 5 for a scavenge
                    ' of 2500, and is added without the factor of 10.
                    valueTmp = ((10 * System.Math.Min(5000, zoneMiningZScavenge)) / 5000)
                    If valueTmp > 0 Then
                        ii = TmpSL.FindNr(hexZoneNr, -1, -1, -1, -1, -1)
                        If ii = -1 Then
                            TmpSL.Add(hexZoneNr, (valueTmp), 10, 0, 0, 0, 0, True, False)
                        Else
                            TmpSL.Weight(ii) += (valueTmp)
                            TmpSL.Data1(ii) += 10
                        End If
                    End If
                End If

                ' For type 5 the island tile value is added on top of whichever branch above
                ' applied, for the same hex.
                If subSubType = 5 Then
                    islandTile = (Val(data.StringListObj(islandLayerSLID).GetData2(0, data.MapObj(0).HexObj(markerWidth, markerHeight).LandscapeType, 1, 5, 2)))
                    If islandTile > 0 Then
                        ' An island value of 3 gives 30, which is added to the zone as 300.
                        valueTmp = (((((100 * islandTile) / 10))))
                        If valueTmp > 0 Then
                            ii = TmpSL.FindNr(hexZoneNr, -1, -1, -1, -1, -1)
                            If ii = -1 Then
                                TmpSL.Add(hexZoneNr, (valueTmp * 10), 10, 0, 0, 0, 0, True, False)
                            Else
                                TmpSL.Weight(ii) += (valueTmp * 10)
                                TmpSL.Data1(ii) += 10
                            End If
                        End If
                    End If

                End If

            Next
        Next

        For i = 0 To data.StringListObj(slotAssets).Length Step 1
            markerWidth = Val(data.StringListObj(slotAssets).Data(i, 0))
            markerHeight = Val(data.StringListObj(slotAssets).Data(i, 1))
            assetTypeCol4 = Val(data.StringListObj(slotAssetTypes).GetData(0, markerHeight, 4))
            assetTypeCol7 = Val(data.StringListObj(slotAssetTypes).GetData(0, markerHeight, 7))
            assetMiningType = Val(data.StringListObj(slotAssetTypes).GetData(0, markerHeight, 9))
            ' A matching mining asset needs a 2 in asset type column 4 or 7, and its column 9 must
            ' equal subSubType.
            If assetTypeCol4 = 2 Or assetTypeCol7 = 2 Then
                If assetMiningType = subSubType Then
                    TmpSL.AddWeight(markerWidth, 300, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next

        For i = 0 To TmpSL.Counter Step 1
            If TmpSL.Weight(i) > 0 Then
                ' The square root compresses large sums. Every entry with a positive weight is
                ' rooted. The asset bonus above is added before the root, unlike in the food list.
                TmpSL.Weight(i) = Math.Sqrt(TmpSL.Weight(i))
            End If
        Next


        ' Data1 held hex counts in steps of 10, but the ranking overwrites it.
        TmpSL = Helper_PercentifySL(TmpSL)

        Return TmpSL

    End Function

    ''' <summary>
    ''' Ranks zones by population plus workers, optionally smoothed over neighbouring zones for
    ''' fuzzyPopSteps rounds.
    ''' </summary>
    Public Function GetZonePopRankingList(ByVal fuzzyPopSteps As Integer) As SimpleList
        Dim i As Integer
        Dim Autoi As Integer
        Dim Autoi3 As Integer
        Dim fuzzyPopStepI As Integer

        Dim somevar As SimpleList = New SimpleList
        Dim workingSomevar As SimpleList
        Dim zoneNeighbours As SimpleList

        Dim lastZoneRow As Integer
        Dim zoneNumber As Integer
        Dim zoneKind As Integer
        Dim zonePop As Integer
        Dim zoneWorker As Integer
        Dim neighbourPop As Integer
        Dim popSum As Integer
        Dim zonePopTotal As Integer

        lastZoneRow = data.StringListObj(slotZones).Length
        For i = 0 To lastZoneRow Step 1
            zoneNumber = Val(data.StringListObj(slotZones).Data(i, 0))
            zoneKind = Val(data.StringListObj(slotZones).Data(i, 1))
            ' Only zone rows whose column 1 is 1 get an entry; the pop and worker values come from
            ' the zone keys list, keyed by zone number.
            If zoneKind = 1 Then
                zonePop = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneNumber, 1, "pop", 2))
                zoneWorker = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneNumber, 1, "worker", 2))
                zonePopTotal = zonePop + zoneWorker
                somevar.Add(zoneNumber, zonePopTotal, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        If fuzzyPopSteps > 0 Then
            For fuzzyPopStepI = 1 To fuzzyPopSteps Step 1
                ' Each round works on a clone and then copies it back, so one round's results
                ' become the next round's input.
                workingSomevar = somevar.Clone
                For Autoi = 0 To workingSomevar.Counter Step 1

                    zoneNeighbours = DrawMod.TGame.EventRelatedObj.helper_GetZoneNeighbourSlots(workingSomevar.Id(Autoi))

                    ' In round s, the zone's current value has weight s² and each neighbour has
                    ' weight 1. For example, in round 1 a zone with 100 and neighbours with 40 and
                    ' 70 becomes (100 + 40 + 70) / 3 = 70. In round 2 it becomes (70 × 4 + 110) /
                    ' 6 = 65.
                    zonePop = workingSomevar.Weight(Autoi) * (fuzzyPopStepI * fuzzyPopStepI)
                    popSum = fuzzyPopStepI * fuzzyPopStepI

                    For Autoi3 = 0 To zoneNeighbours.Counter Step 1
                        ' Neighbour ids are row indexes into the zones list, and neighbours use
                        ' their unsmoothed pop plus workers from the zone keys. Updating this list
                        ' in place therefore does not affect other zones within the same round.
                        zoneNumber = Val(data.StringListObj(slotZones).Data(zoneNeighbours.Id(Autoi3), 0))
                        neighbourPop = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneNumber, 1, "pop", 2))
                        zoneWorker = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneNumber, 1, "worker", 2))
                        zonePopTotal = neighbourPop + zoneWorker
                        zonePop += zonePopTotal
                        popSum += 1
                    Next
                    zonePop /= popSum
                    workingSomevar.Weight(Autoi) = zonePop
                Next
                somevar = workingSomevar.Clone
            Next
        End If

        somevar = Helper_PercentifySL(somevar)
        Return somevar
    End Function


    ''' <summary>
    ''' Runs the ocean analysis in a fixed order: islands and HQs first, then troops, new HQ
    ''' allowance, contracts and auxiliaries.
    ''' </summary>
    Public Sub DoOceansAnalysis()

        iNotUsingNavy = False
        DoOceansAnalysis_IslandsAndSHQ()

        ' The islands step decides whether the naval steps run at all; if it leaves iNotUsingNavy
        ' True, none of the later steps are called.
        If iNotUsingNavy = True Then
            Return
        End If

        DoOceansAnalysis_Troops(False)
        DoOceanAnalysis_AllowAddNewSHQs()
        DoOceansAnalysis_MTH_Contracts()
        DoOceansAnalysis_MTH_Aux()
    End Sub


End Class
