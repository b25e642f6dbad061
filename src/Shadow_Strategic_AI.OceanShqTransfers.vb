' Redistributes supplies and population among the current regime's ocean SHQs (historical units of
' type 8) for one turn, logging each step and writing the log at the end. First it logs the
' shortages each SHQ reports and lifts every hex's LIS points to at least half its LIS history. It
' then collects the SHQs and clears their sent and received counters. Repeated passes over every
' ordered donor–receiver pair move item weight, and sometimes zone population, along the LIS route
' between them, charging LIS points on that route. Passes continue until one makes no item or
' population move.
Imports System.Math
Imports SharpDX
Imports System.Collections.Generic
Partial Public Class Shadow_Strategic_AI

    ''' <summary>
    ''' Index into data.StringListObj of the list read on each call for the names of item types 1 to
    ''' 16.
    ''' </summary>
    Public slotItemType As Int32


    Public Sub DoOceanAnalysis_ShqTransfers()
        ' The log starts empty on each call and is only written at the very end, so the early
        ' exits below leave nothing written.
        ai.ClearLog()

        Dim h As Integer

        ' Item types run from 1 to 16; element 0 of ItemName is never filled.
        Dim maxItemType As Integer = 16
        Dim ItemName(maxItemType) As String

        Dim i, j As Integer


        For i = 1 To maxItemType
            ItemName(i) = data.StringListObj(slotItemType).GetData(0, i, 1)
        Next


        ai.AddLog("STATS OF REQUESTS")
        ' Unit indexes run from 0 to UnitCounter inclusive, and only units of the regime whose
        ' turn it is are looked at.
        For i = 0 To data.UnitCounter
            If data.UnitObj(i).Regime = data.Turn Then
                ' A Historical value of -1 means the unit has no historical unit, so it has none
                ' of the history variables read below.
                j = data.UnitObj(i).Historical
                If j > -1 Then
                    If data.HistoricalUnitObj(j).Type = 8 Then 'SHQ
                        For h = 1 To maxItemType 'LOOP ITEMS

                            ' History variable 1025300 + h holds the SHQ's shortage for item h;
                            ' the final overview logs it as Req/Short.
                            Dim sShort As Integer = data.HistoricalUnitObj(j).GiveHisVarValue((1025000 + 300) + h)

                            If sShort > 0 Then
                                ai.AddLog(data.UnitObj(i).Name & " => " & ItemName(h) & " : " & sShort.ToString)
                            End If


                        Next h


                    End If
                End If
            End If
        Next i


        'RETURNS ON LQ OCEAN
        For x As Int32 = 0 To data.MapObj(0).MapWidth
            For y As Int32 = 0 To data.MapObj(0).MapHeight

                ' Each hex keeps seven LIS slots, 0 to 6.
                For z As Int32 = 0 To 6
                    If data.MapObj(0).HexObj(x, y).LIStotalHistory(z) > 0 Then
                        ' CInt rounds half to even: a history of 9 gives 4.5 and then 4, while 11
                        ' gives 5.5 and then 6.
                        Dim halfValue As Int32 = CInt((data.MapObj(0).HexObj(x, y).LIStotalHistory(z)) / 2)
                        ' Points are only ever raised to half the history, never lowered, so a hex
                        ' already above half keeps its value.
                        If halfValue > data.MapObj(0).HexObj(x, y).LISpoints(z) Then
                            data.MapObj(0).HexObj(x, y).LISpoints(z) = halfValue
                        End If
                    End If
                Next z

            Next y
        Next x


        Dim context As String = "8004_DoOceansAnalysis_SHQTransfers"


        ' slotRegimes is resolved on every call from the string list ID held in the SE_Data
        ' library variable 143.
        slotRegimes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))


        Dim HQloc, j1, j2 As Int32

        ' Column 12 of the row for RegimeId holds the HQ ID; Val turns a non-numeric cell into 0.
        Dim HQ_ID As Integer = Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 12))
        HQloc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(HQ_ID)


        Dim [lib] As Integer
        Dim maxW As Integer = data.MapObj(0).MapWidth
        Dim zonePopulation As Int32
        Dim maxH As Integer = data.MapObj(0).MapHeight


        ' Library variable index of "Zones" in SE_Data, read per hex just below.
        [lib] = data.FindLibVar("Zones", "SE_Data")

        Dim iMapMaxVal As Int32 = 0
        ' hexZonesMap gets each hex's Zones value, while the maximum taken in the same loop is
        ' read from the class's iMap.
        Dim hexZonesMap As New AIMatrix(ai)
        For x As Int32 = 0 To maxW
            For y As Int32 = 0 To maxH
                hexZonesMap.Value(x, y) = data.MapObj(0).HexObj(x, y).GetHexLibVarValue([lib])
                If iMap.Value(x, y) > iMapMaxVal Then iMapMaxVal = iMap.Value(x, y)
            Next y
        Next x

        ' With no hex in iMap above zero there are no zones to match SHQs against, so the method
        ' stops here. The LIS changes above are kept, but the log is not written.
        If iMapMaxVal < 1 Then Exit Sub


        Dim oceanShqList As New SimpleList
        Dim oceanShqList_names As New SimpleStringList

        For i = 0 To data.UnitCounter
            ' Only non-predefined units (PreDef = -1) of the current regime are collected.
            If data.UnitObj(i).PreDef = -1 And data.UnitObj(i).Regime = data.Turn Then
                j = data.UnitObj(i).Historical
                If j > -1 AndAlso data.HistoricalUnitObj(j).Type = 8 Then
                    ' The list stores unit indexes; oceanShqList_names is filled in the same
                    ' order, so one position i indexes both lists.
                    oceanShqList.Add(i, 1, 0, 0, 0, 0, 0, False, False)
                    ' Sent (1025100 + h) and received (1025200 + h) counters for slots 1 to 29
                    ' start at zero on each call. The transfer limits below read them back, so
                    ' each call works from zero.
                    For h = 1 To 29
                        data.HistoricalUnitObj(j).SetHisVarValue(1025100 + h, 0)
                        data.HistoricalUnitObj(j).SetHisVarValue(1025200 + h, 0)
                    Next h

                    oceanShqList_names.Add(data.UnitObj(i).Name, 1, 0, 0, 0, 0, 0, False, False)
                End If
            End If
        Next i

        ' The lists are iterated 0 To Counter, so Counter is the last index; with fewer than two
        ' SHQs no pair exists.
        If oceanShqList.Counter < 1 Then Exit Sub

        ' Pair flags by list position, set in both directions when the route has too little LIS.
        ' They are never cleared, so a blocked pair is skipped for the rest of the call.
        Dim oceanShqs_used(oceanShqList.Counter + 2, oceanShqList.Counter + 2) As Boolean

        Dim first, second, zoneLoc, zoneRow, iii, lShq1pool, step1, popLeft1, popLeft2 As Int32, update As Boolean
        Dim ghg, gg As Int32

        ' checkSmallest keeps the passes going; update marks an item move within the current pass;
        ' iii counts passes that moved population but no items.
        Dim checkSmallest As Boolean = True

        Dim lowestLisPointsOnTrajectory, transfer, updateTotalNeed, updatedTotalNeed2, update1, update2, shortage1, shortage2, received1 As Int32

        While checkSmallest
            step1 += 1
            checkSmallest = False
            update = False

            ai.AddLog("------- Steppy #" & step1.ToString & " ----------------------------------------------")

            ' In each ordered pair, first is the donor unit index and second is the receiver unit
            ' index.
            For i = 0 To oceanShqList.Counter
                first = oceanShqList.Id(i)
                For j = 0 To oceanShqList.Counter
                    second = oceanShqList.Id(j)

                    If i <> j And oceanShqs_used(i, j) = False Then

                        Dim zoneKey As Int32

                        ' History variable 1025004 is the donor's population pool, used only by
                        ' the population transfer further down.
                        lShq1pool = data.HistoricalUnitObj(data.UnitObj(first).Historical).GiveHisVarValue(1025000 + 4)

                        ' History variable 1025001 is a need level; both SHQs' levels gate the
                        ' pair.
                        updateTotalNeed = data.HistoricalUnitObj(data.UnitObj(first).Historical).GiveHisVarValue(1025000 + 1)

                        updatedTotalNeed2 = data.HistoricalUnitObj(data.UnitObj(second).Historical).GiveHisVarValue(1025000 + 1)

                        ' The zone values at both SHQs' hexes pick the zones whose population the
                        ' population transfer uses.
                        Dim zone1 As Int32 = iMap.Value(data.UnitObj(first).X, data.UnitObj(first).Y)
                        Dim zone2 As Int32 = iMap.Value(data.UnitObj(second).X, data.UnitObj(second).Y)

                        ' Both need levels must be at least 1, and at least one must be 3 or more.
                        ' So levels 2 and 3 pass, 2 and 2 fail, and 0 and 5 fail.
                        If (updateTotalNeed >= 3 Or updatedTotalNeed2 >= 3) And (updateTotalNeed >= 1 And updatedTotalNeed2 >= 1) Then


                            lowestLisPointsOnTrajectory = 0
                            If DrawMod.TGame.EventRelatedObj.Helper_AirEnabled() Then
                                ' A LIS move prediction is run from the donor's hex before the
                                ' route is queried from the receiver's hex back to the donor.
                                DrawMod.TGame.HandyFunctionsObj.MakeMovePredictionLIS(DrawMod.TGame.Data.UnitObj(first).X, DrawMod.TGame.Data.UnitObj(first).Y, DrawMod.TGame.Data.UnitObj(first).Map, -1, False, False, False, 0, 999, False, False, False, -1)
                            Else
                                DrawMod.TGame.HandyFunctionsObj.MakeMovePredictionLIS(DrawMod.TGame.Data.UnitObj(first).X, DrawMod.TGame.Data.UnitObj(first).Y, DrawMod.TGame.Data.UnitObj(first).Map, -1, False, False, False, 0, 999, False, False, False, -1)

                            End If
                            ' The lowest LIS value along the route limits how much can move
                            ' between this pair.
                            lowestLisPointsOnTrajectory = DrawMod.TGame.ProcessingObj.LIS_GetLowestPointsOnTrajectory(DrawMod.TGame.Data.UnitObj(second).X, DrawMod.TGame.Data.UnitObj(second).Y, DrawMod.TGame.Data.UnitObj(first).X, DrawMod.TGame.Data.UnitObj(first).Y, True, 0, 1)

                            ' A negative result counts as 0, so the check below blocks the pair.
                            If lowestLisPointsOnTrajectory < 0 Then
                                lowestLisPointsOnTrajectory = 0
                            End If

                            ' Below 5 points the pair is blocked in both directions, and Continue
                            ' For moves on to the next receiver.
                            If lowestLisPointsOnTrajectory < 5 Then
                                oceanShqs_used(i, j) = True
                                oceanShqs_used(j, i) = True
                                ai.AddLog("Not enough LIS left between " & oceanShqList_names.Id(i) & " and " & oceanShqList_names.Id(j) & ".")
                                Continue For
                            End If


                            ai.AddLog("***" & lowestLisPointsOnTrajectory.ToString & " LIS Points between " & oceanShqList_names.Id(i) & " and " & oceanShqList_names.Id(j) & ".")

                            For g = 1 To maxItemType

                                ' The donor offers its weight of item g divided by the number of
                                ' SHQs plus one. For example, weight 100 with four SHQs (Counter
                                ' 3) gives ceil(100/5) = 20.
                                transfer = CInt(Ceiling(data.UnitObj(first).items.list.FindWeight(g, -1, -1, -1, -1, -1) / (2 + oceanShqList.Counter)))

                                shortage2 = data.HistoricalUnitObj(data.UnitObj(second).Historical).GiveHisVarValue((1025000 + 300) + g)
                                shortage1 = data.HistoricalUnitObj(data.UnitObj(first).Historical).GiveHisVarValue((1025000 + 300) + g)

                                ' The receiver's received counter and the donor's sent counter are
                                ' re-read for each item, so moves made by earlier pairs in this
                                ' call are counted.
                                update2 = data.HistoricalUnitObj(data.UnitObj(second).Historical).GiveHisVarValue((1025000 + 200) + g)

                                received1 = data.HistoricalUnitObj(data.UnitObj(first).Historical).GiveHisVarValue((1025000 + 200) + g)

                                update1 = data.HistoricalUnitObj(data.UnitObj(first).Historical).GiveHisVarValue((1025000 + 100) + g)

                                Dim donorShortage As Int32 = data.HistoricalUnitObj(data.UnitObj(first).Historical).GiveHisVarValue((1025000 + 300) + g)


                                Dim donorNeedLevel As Int32 = data.HistoricalUnitObj(data.UnitObj(first).Historical).GiveHisVarValue(1025000 + 1)

                                ' A donor at need level 3 or more keeps its share if its own
                                ' shortage is above a tenth of that share. With a share of 20, any
                                ' shortage above 2 makes it 0.
                                If donorShortage > transfer / 10 And donorNeedLevel >= 3 Then
                                    transfer = 0
                                End If

                                ' What the receiver can still take is its shortage minus what it
                                ' has already received during this call.
                                Dim availableForTrans As Int32 = shortage2 - update2
                                ' For item 9, a donor at need level 2 or less with no shortage and
                                ' nothing received offers its whole weight to a receiver at level
                                ' 4 or more. The receiver's need grows by half that weight minus
                                ' what the donor has already sent. Example: weight 40 and 5 sent
                                ' give j1 = 15.
                                If updateTotalNeed <= 2 And updatedTotalNeed2 >= 4 Then
                                    If g = 9 Then
                                        If shortage1 < 1 And received1 < 1 Then
                                            transfer = Convert.ToInt32(Ceiling(data.UnitObj(first).items.list.FindWeight(g, -1, -1, -1, -1, -1)))

                                            j1 = Max(0, CInt(transfer / 2) - update1)
                                            availableForTrans += j1
                                            ' Shortage is turned into a quantity by dividing by 20
                                            ' below, so j1 * 20 adds exactly j1 units there.
                                            shortage2 += j1 * 20
                                            ai.AddLog("...Added non-structural " & j1.ToString & " recruits need for CORE SHQ.")
                                        End If
                                    End If
                                End If


                                If availableForTrans > 0 Then

                                    ' The amount is capped by ceil(shortage / 20), by what the
                                    ' receiver can still take, by the donor's share and by the
                                    ' route's LIS. Example: shortage 130, nothing received, share
                                    ' 20 and LIS 12 give min(7, 130) = 7.
                                    j2 = Min(CInt(Ceiling(shortage2 / 20)), availableForTrans)

                                    If j2 > transfer Then
                                        j2 = transfer
                                    End If
                                    If j2 > lowestLisPointsOnTrajectory Then
                                        j2 = lowestLisPointsOnTrajectory
                                    End If

                                    If j2 > 0 Then

                                        ai.AddLog("Req/Shortage: " & shortage2.ToString & ", Av: " & transfer.ToString & ", Rec: " & update2.ToString & " Need: " & availableForTrans.ToString & " SENDING " & ItemName(g) & " QTY: " & j2.ToString)


                                        ' LIS points equal to the amount are taken from the route,
                                        ' starting at the receiver's hex.
                                        DrawMod.TGame.ProcessingObj.LIS_RemovePointsFromTrajectory(DrawMod.TGame.Data.UnitObj(second).X, DrawMod.TGame.Data.UnitObj(second).Y, j2, -1, 1, 1)

                                        DrawMod.TGame.Data.UnitObj(first).items.list.RemoveWeight(g, j2, 0, 0, 0, 0, 0, True, False)
                                        ' The donor's item entries at weight zero or below are
                                        ' dropped once its weight is reduced.
                                        DrawMod.TGame.Data.UnitObj(first).items.list.removeWeight0orLower()

                                        DrawMod.TGame.Data.UnitObj(second).items.list.AddWeight(g, j2, 0, 0, 0, 0, 0, True, False, False)

                                        ' Both counters are written back to the history variables,
                                        ' so later items and pairs in this call see the new
                                        ' totals.
                                        update2 += j2

                                        update1 += j2

                                        data.HistoricalUnitObj(data.UnitObj(second).Historical).SetHisVarValue((1025000 + 200) + g, update2)
                                        data.HistoricalUnitObj(data.UnitObj(first).Historical).SetHisVarValue((1025000 + 100) + g, update1)


                                        ' Any item move asks for another pass, and it also blocks
                                        ' population moves for the rest of this pass.
                                        checkSmallest = True
                                        update = True
                                    End If
                                End If
                            Next g


                            ' Population moves only from a donor with a positive pool and need
                            ' level 2 or less to a receiver at level 4 or more, in a pass with no
                            ' item move so far, for at most five such passes.
                            If lShq1pool > 0 Then
                                If updateTotalNeed <= 2 Then
                                    If updatedTotalNeed2 >= 4 Then
                                        If update = False Then

                                            If iii < 5 Then

                                                ' The amount is a twentieth of the pool, at least 1,
                                                ' capped so five times the amount fits the route's
                                                ' LIS and by the pool. Example: pool 130 gives
                                                ' CInt(6.5) = 6, and LIS 25 cuts it to 5.
                                                transfer = Max(1, CInt(lShq1pool / 20))

                                                If transfer * 5 > lowestLisPointsOnTrajectory Then
                                                    transfer = CInt(lowestLisPointsOnTrajectory / 5)
                                                End If

                                                If transfer > lShq1pool Then
                                                    transfer = lShq1pool
                                                End If

                                                If transfer > 0 Then

                                                    popLeft1 = transfer

                                                    popLeft2 = transfer
                                                    ' updatedTotalNeed2 is reused here as the total
                                                    ' population of the donor's zones. A zone counts
                                                    ' when the location in its column 6 lies in zone1,
                                                    ' on a hex of the current regime, with the donor as
                                                    ' that location's HQ.
                                                    updatedTotalNeed2 = 0

                                                    For zoneRow = 0 To data.StringListObj(slotZones).Length
                                                        zoneKey = Val(data.StringListObj(slotZones).Data(zoneRow, 0))
                                                        zoneLoc = Val(data.StringListObj(slotZones).Data(zoneRow, 6))
                                                        If zoneLoc > 0 Then
                                                            zoneLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(zoneLoc)
                                                            If zoneLoc > -1 Then
                                                                If iMap.Value(data.LocObj(zoneLoc).X, data.LocObj(zoneLoc).Y) = zone1 Then
                                                                    If data.MapObj(0).HexObj(data.LocObj(zoneLoc).X, data.LocObj(zoneLoc).Y).Regime = data.Turn Then
                                                                        If data.LocObj(zoneLoc).HQ = first Then
                                                                            zonePopulation = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneKey, 1, "pop", 2))

                                                                            updatedTotalNeed2 += zonePopulation

                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next zoneRow


                                                    ' Without population in the donor's zones nothing
                                                    ' moves and this pair does not ask for another pass.
                                                    If updatedTotalNeed2 > 0 Then

                                                        ai.AddLog("----Sending POP QTY: " & transfer.ToString & "   ******at double lis pts*******")


                                                        ' The route is charged twice the population moved.
                                                        DrawMod.TGame.ProcessingObj.LIS_RemovePointsFromTrajectory(DrawMod.TGame.Data.UnitObj(second).X, DrawMod.TGame.Data.UnitObj(second).Y, transfer * 2, -1, 1, 1)

                                                        data.HistoricalUnitObj(data.UnitObj(first).Historical).SetHisVarValue(1025000 + 4, lShq1pool - transfer)


                                                        For zoneRow = 0 To data.StringListObj(slotZones).Length
                                                            zoneKey = Val(data.StringListObj(slotZones).Data(zoneRow, 0))
                                                            zoneLoc = Val(data.StringListObj(slotZones).Data(zoneRow, 6))
                                                            If zoneLoc > 0 And popLeft1 > 0 Then
                                                                zoneLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(zoneLoc)
                                                                If zoneLoc > -1 Then
                                                                    If iMap.Value(data.LocObj(zoneLoc).X, data.LocObj(zoneLoc).Y) = zone1 Then
                                                                        If data.MapObj(0).HexObj(data.LocObj(zoneLoc).X, data.LocObj(zoneLoc).Y).Regime = data.Turn Then
                                                                            If data.LocObj(zoneLoc).HQ = first Then
                                                                                zonePopulation = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneKey, 1, "pop", 2))


                                                                                ' Each donor zone loses its share, rounded up and
                                                                                ' capped by what is left to remove. Example: 5 moved
                                                                                ' from zones of 30 and 70 gives 2 from the first
                                                                                ' zone, then min(3, 4) = 3 from the second.
                                                                                j1 = Min(popLeft1, CInt(Ceiling(transfer * zonePopulation / updatedTotalNeed2)))

                                                                                zonePopulation -= j1
                                                                                popLeft1 -= j1

                                                                                ai.AddLog("------- Removed " & j1.ToString & " Pop from " & data.StringListObj(slotZones).Data(zoneRow, 7))

                                                                                If zonePopulation < 0 Then zonePopulation = 0

                                                                                data.StringListObj(slotZoneKeys).SetData2(0, zoneKey, 1, "pop", 2, zonePopulation, False)

                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next zoneRow


                                                        ' The total is rebuilt from the receiver's zones in
                                                        ' zone2, with the receiver as HQ, so its zones can
                                                        ' share the moved population the same way.
                                                        updatedTotalNeed2 = 0
                                                        For zoneRow = 0 To data.StringListObj(slotZones).Length
                                                            zoneKey = Val(data.StringListObj(slotZones).Data(zoneRow, 0))
                                                            zoneLoc = Val(data.StringListObj(slotZones).Data(zoneRow, 6))


                                                            If zoneLoc > 0 Then
                                                                zoneLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(zoneLoc)
                                                                If zoneLoc > -1 Then
                                                                    If iMap.Value(data.LocObj(zoneLoc).X, data.LocObj(zoneLoc).Y) = zone2 Then
                                                                        If data.MapObj(0).HexObj(data.LocObj(zoneLoc).X, data.LocObj(zoneLoc).Y).Regime = data.Turn Then
                                                                            If data.LocObj(zoneLoc).HQ = second Then
                                                                                zonePopulation = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneKey, 1, "pop", 2))

                                                                                updatedTotalNeed2 += zonePopulation

                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If

                                                        Next zoneRow


                                                        For zoneRow = 0 To data.StringListObj(slotZones).Length
                                                            zoneKey = Val(data.StringListObj(slotZones).Data(zoneRow, 0))
                                                            zoneLoc = Val(data.StringListObj(slotZones).Data(zoneRow, 6))


                                                            If zoneLoc > 0 And popLeft2 > 0 Then
                                                                zoneLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(zoneLoc)
                                                                If zoneLoc > -1 Then
                                                                    If iMap.Value(data.LocObj(zoneLoc).X, data.LocObj(zoneLoc).Y) = zone2 Then
                                                                        If data.MapObj(0).HexObj(data.LocObj(zoneLoc).X, data.LocObj(zoneLoc).Y).Regime = data.Turn Then
                                                                            If data.LocObj(zoneLoc).HQ = second Then
                                                                                zonePopulation = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneKey, 1, "pop", 2))

                                                                                ' The same rounded-up share is used as for the
                                                                                ' donor, capped by what is left to add.
                                                                                j1 = Min(popLeft2, CInt(Ceiling(transfer * zonePopulation / updatedTotalNeed2)))
                                                                                zonePopulation += j1

                                                                                popLeft2 -= j1

                                                                                ai.AddLog("------- Added " & j1.ToString & " Pop from " & data.StringListObj(slotZones).Data(zoneRow, 7))

                                                                                If zonePopulation < 0 Then zonePopulation = 0

                                                                                data.StringListObj(slotZoneKeys).SetData2(0, zoneKey, 1, "pop", 2, zonePopulation, False)

                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If

                                                        Next zoneRow


                                                        ' The pass goes on without update being set, so the
                                                        ' end of the pass counts it toward the five-pass
                                                        ' limit on population moves.
                                                        checkSmallest = True
                                                    End If
                                                End If



                                            End If
                                        End If
                                    End If
                                End If
                            End If


                        End If
                    End If
                Next j
            Next i


            ' Only passes that moved population but no items raise iii. When neither kind of move
            ' happens, checkSmallest stays False and the loop ends.
            If update = False Then
                If checkSmallest Then iii += 1
            End If
        End While

        ' A closing summary per SHQ lists every item with a nonzero shortage, received amount or
        ' sent amount.
        ai.AddLog("OVERVIEW OF CURRENT STATS")

        For i = 0 To oceanShqList.Counter
            ghg = oceanShqList.Id(i)
            gg = data.UnitObj(ghg).Historical

            ai.AddLog("SHQ: " & oceanShqList_names.Id(i))

            For j = 1 To maxItemType
                Dim ghh As Int32 = data.HistoricalUnitObj(gg).GiveHisVarValue((1025000 + 300) + j)
                Dim ghh3 As Int32 = data.HistoricalUnitObj(gg).GiveHisVarValue((1025000 + 200) + j)
                Dim ghh4 As Int32 = data.HistoricalUnitObj(gg).GiveHisVarValue((1025000 + 100) + j)

                If ghh > 0 Or ghh4 > 0 Or ghh3 > 0 Then
                    ai.AddLog(ItemName(j) & " : Req/Short: " & ghh.ToString & ", Received: " & ghh3.ToString & ", Sent: " & ghh4.ToString)
                End If
            Next j
        Next i

        ' The whole log is written under the context name set earlier.
        ai.WriteLog(context)

    End Sub


End Class
