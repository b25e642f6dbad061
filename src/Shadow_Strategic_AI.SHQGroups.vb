' Reorganises the current AI regime's SHQ units for the turn. It lists the SHQs commanding the
' regime's owned home zones and gives each a stage, then merges SHQs that share a reachable area,
' builds roads, repairs or creates location HQs and fires reinforcement events against a cloned
' item stock. These steps repeat, up to ten passes, while changes1 reports a change. A second loop
' reattaches subordinates by SHQ reach, turning some cut-off units into battle groups, and the end
' removes SHQs nothing reports to. Each reach test reads EditObj.TempValue(0), so it must follow
' the move prediction from the matching SHQ or location.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Math
Imports System.Drawing.Drawing2D

Partial Public Class Shadow_Strategic_AI

    ''' <summary>
    ''' Zones are matched against RegimeId through their home regime column, while hex, unit and
    ''' location ownership is matched against data.Turn. ShqList and shqUnitNr are class fields that
    ''' this method rewrites, and ShqList keeps the SHQ historical IDs with their stages in Data1
    ''' after the call. The islandNewSHQAllowed, islandMustHaveNewSHQ and islandEconomicLevel arrays
    ''' must already be filled for the navy branches, and islandMustHaveNewSHQ is cleared here for
    ''' each island that gets an SHQ.
    ''' </summary>
    Public Sub GetSHQgroupsAndStagesAndOobAndSHQchanges()
        Dim i As Integer

        Dim u As Integer
        Dim p As Integer
        Dim keyZone As Integer
        Dim ii1 As Integer
        Dim lis1 As Integer
        Dim zone1 As Integer
        Dim loc As Integer
        Dim homeRegime As Integer
        Dim homeRegime3 As Integer
        Dim x As Integer
        Dim s As Integer
        Dim undamaged As Integer
        Dim SC2group As Integer
        Dim subordinateOobType As Integer
        Dim ii As Integer
        Dim unitSfType As Integer
        Dim unitOobType As Integer
        Dim pr As Integer
        Dim gr As Integer
        Dim iii As Integer
        Dim unitHq As Integer
        Dim zonePopValue As Integer

        ' changes1 starts True so the first pass runs unconditionally. changes2 is set True
        ' separately just before the assignment loop.
        Dim changes1 As Boolean = True
        Dim changes2 As Boolean
        Dim tempLoop As Integer = 0
        Dim z As Integer
        Dim z2 As Integer
        Dim removeHis As Integer
        Dim sftID As Integer
        Dim jj As Integer
        Dim removeSHQunit As Integer
        Dim sc2UnitNr As Integer
        Dim minHeldNeed As Integer
        Dim minHeld As Integer = 0
        Dim heldCount As Integer = 0
        Dim reportingUnits As Integer
        Dim shqStage As Integer
        Dim oobColumn4Value As Integer
        Dim textHistorical As Integer
        Dim shqLocId As Integer
        Dim zx As Integer
        Dim ys As Integer
        Dim idx As Integer
        Dim stringListNr As Integer

        Dim cnt3 As Integer
        Dim R As Integer
        Dim missingType As Integer
        Dim slotMaxCount As Integer
        Dim k As Integer
        Dim j As Integer
        Dim toeReinfList As SimpleList
        Dim reinfSfTypes As SimpleList
        Dim TSget1Cost As Integer
        Dim reinfItems As SimpleList
        Dim heldSum As Integer
        Dim neededSum As Integer
        Dim coveragePercent As Integer
        Dim idxfriendlySlot As Integer
        Dim listb As SimpleList
        Dim listc As SimpleList
        Dim reinfEvent As String = ""
        Dim listd As SimpleList
        Dim neighbourZone As Integer
        Dim roadMade As Boolean
        Dim keepHq As Boolean
        Dim shqAllowed As Boolean
        Dim existingShqFound As Boolean
        Dim leaveUnitAlone As Boolean
        Dim zonesLibVar As Integer
        Dim candidateCity As Integer
        Dim keptWorker As Integer
        Dim capitalLocationId As Integer
        Dim candidateLoc As Integer
        Dim UnitCountry As Boolean
        Dim variable3 As Integer
        Dim usedShqList As SimpleList
        Dim usedRound As Integer
        Dim candidateIsland As Integer
        Dim islandOfShq As Integer
        Dim unusedShqList As SimpleList
        Dim h As Integer
        Dim PrioLevel As Integer
        Dim o As Integer
        Dim firstCol As Integer
        Dim lastCol As Integer
        Dim newTemp() As ItemList

        ' Rebuilds the LIS network before the first pass, so the move predictions below start from
        ' the current connections. It is called again each time a road is made.
        DrawMod.TGame.ProcessingObj.LIS_SetNetwork(False, True, -1)

        ' Each pass rebuilds ShqList from scratch. Any merge, road, HQ reassignment, new SHQ or
        ' reinforcement event sets changes1 and causes another pass. tempLoop counts the passes
        ' for the cap checked at the bottom of the loop.
        Do While changes1
            changes1 = False
            tempLoop += 1

            ShqList = New SimpleList
            ' In these zone loops undamaged holds the location ID from column 6, and homeRegime
            ' holds the home regime from column 8. A location ID of 0 or less, or one that
            ' GetLocationByID cannot resolve, adds nothing. The same HQ can be reached from
            ' several zones.
            For p = 0 To data.StringListObj(slotZones).Length
                undamaged = Val(data.StringListObj(slotZones).Data(p, 6))
                homeRegime = Val(data.StringListObj(slotZones).Data(p, 8))
                If homeRegime = RegimeId AndAlso undamaged > 0 Then
                    zone1 = ai.game.HandyFunctionsObj.GetLocationByID(undamaged)
                    If zone1 > -1 Then
                        ' A home zone counts only while the hex of its location is owned by the
                        ' regime whose turn it is, so a captured home zone contributes no SHQ.
                        If data.MapObj(0).HexObj(data.LocObj(zone1).X, data.LocObj(zone1).Y).Regime = data.Turn Then
                            gr = data.LocObj(zone1).HQ
                            If gr > -1 Then
                                iii = data.UnitObj(gr).Historical
                                If iii > -1 Then
                                    ShqList.AddWeight(data.HistoricalUnitObj(iii).ID, 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        End If
                    End If
                End If
            Next p


            For p = 0 To ShqList.Counter
                ' totalLis is rebuilt for each entry from all of the regime's home zones, without
                ' reference to p, so every entry receives the same stage. Unlike the list above,
                ' ownership of the location hex is not checked here.
                Dim totalLis(99) As Integer
                For ii = 0 To data.StringListObj(slotZones).Length
                    keyZone = Val(data.StringListObj(slotZones).Data(ii, 0))
                    undamaged = Val(data.StringListObj(slotZones).Data(ii, 6))
                    homeRegime = Val(data.StringListObj(slotZones).Data(ii, 8))
                    If homeRegime = RegimeId AndAlso undamaged > 0 Then
                        loc = ai.game.HandyFunctionsObj.GetLocationByID(undamaged)

                        ' ExecMakeAssetPresentation refills slotAssetPresentation for this zone.
                        ' Each row with a positive column 0 then adds its column 4 amount to
                        ' totalLis at that index, which must lie between 0 and 99.
                        ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, keyZone, "", False, False, False, False, False, False, False, Nothing, Nothing, False, False, False)
                        For j = 0 To data.StringListObj(slotAssetPresentation).Length
                            homeRegime3 = Val(data.StringListObj(slotAssetPresentation).Data(j, 0))
                            If homeRegime3 > 0 Then
                                zone1 = Val(data.StringListObj(slotAssetPresentation).Data(j, 4))
                                totalLis(homeRegime3) += zone1
                            End If
                        Next j
                    End If
                Next ii

                ' Stage 2 is the base, and each later test requires the stage reached by the tests
                ' before it, so one entry can climb several steps in one pass. Example:
                ' totalLis(2)=160, (1)=120, (8)=160, (15)=100 and (3)=31 reaches stage 3 by the
                ' first rule and stage 4 by the rule below it. It stops at 4 while (13) is 0.
                shqStage = 2
                If shqStage = 2 And totalLis(2) >= 150 And totalLis(1) >= 100 And totalLis(8) >= 40 Then
                    shqStage = 3
                End If

                ' These are round-based fallbacks. After round 40, index 8 at 40 or more reaches
                ' stage 3 without the index 2 and index 1 totals. After round 60, index 15 at 150
                ' alone is enough.
                If shqStage = 2 And DrawMod.TGame.Data.Round > 40 And totalLis(8) >= 40 Then
                    shqStage = 3
                End If

                If shqStage = 2 And totalLis(15) >= 150 And totalLis(1) >= 100 And totalLis(8) >= 40 Then
                    shqStage = 3
                End If

                If shqStage = 2 And DrawMod.TGame.Data.Round > 60 And totalLis(15) >= 150 Then
                    shqStage = 3
                End If


                ' This rule needs index 3 strictly above 30 and index 8 at 150. Once the round
                ' passes 100, index 3 at 20 or more and index 8 at 90 are enough.
                If shqStage = 3 And totalLis(15) >= 100 And totalLis(3) > 30 And totalLis(8) >= 150 Then
                    shqStage = 4
                End If

                If shqStage = 3 And DrawMod.TGame.Data.Round > 100 And totalLis(3) >= 20 And totalLis(8) >= 90 Then
                    shqStage = 4
                End If


                ' Stages 5, 6 and 7 need only a positive total at index 13, 14 and 4 respectively,
                ' each on top of the stage before it.
                If shqStage = 4 And totalLis(13) > 0 Then
                    shqStage = 5
                End If

                If shqStage = 5 And totalLis(14) > 0 Then
                    shqStage = 6
                End If

                If shqStage = 6 And totalLis(4) > 0 Then
                    shqStage = 7
                End If

                ' The stage sits in Data1 of the entry, beside the SHQ's historical ID in Id.
                ShqList.Data1(p) = shqStage
            Next p

            ' For a regime not run by the AI the method returns here, once stages are set. The
            ' merges, HQ changes, reinforcements, assignment loop, cleanup and final log are all
            ' skipped.
            If DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).AI = False Then
                Exit Sub
            End If

            ' listb holds owned home zones with positive pop and drives the road and HQ repair
            ' steps. listc holds every owned home zone, including pop 0, and drives the island SHQ
            ' step. Both use the zone key as Id and pop as weight.
            listb = New SimpleList
            listc = New SimpleList

            For i = 0 To data.StringListObj(slotZones).Length
                keyZone = Val(data.StringListObj(slotZones).Data(i, 0))
                undamaged = Val(data.StringListObj(slotZones).Data(i, 6))
                homeRegime = Val(data.StringListObj(slotZones).Data(i, 8))
                If homeRegime = RegimeId AndAlso undamaged > 0 Then
                    loc = ai.game.HandyFunctionsObj.GetLocationByID(undamaged)
                    If loc > -1 Then
                        x = data.LocObj(loc).X
                        s = data.LocObj(loc).Y
                        If data.MapObj(0).HexObj(x, s).Regime <> data.Turn Then
                            Continue For
                        End If
                        ' Pop is read from the zone keys list under the key pop for this zone. A
                        ' missing or non-numeric value becomes 0 through Val, which keeps the zone
                        ' out of listb.
                        zonePopValue = Val(Me.data.StringListObj(slotZoneKeys).GetData2(0, keyZone, 1, "pop", 2))
                        If zonePopValue > 0 Then
                            listb.Add(keyZone, zonePopValue, 0, 0, 0, 0, 0, True, False)
                        End If
                        listc.Add(keyZone, zonePopValue, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next i


            If data.Turn = 6 Then
                zonePopValue = zonePopValue
            End If

            ' In this merge step each SHQ in turn acts as the survivor. Its preview fills
            ' EditObj.TempValue(0), and a positive value at another SHQ's hex puts that SHQ within
            ' the survivor's reach. After one removal the inner loop exits, and changes1 brings
            ' the remaining pairs back in the next pass.
            For z = ShqList.Counter To 0 Step -1
                sftID = ShqList.Id(z)
                jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                If sc2UnitNr > -1 Then
                    DrawMod.TGame.HandyFunctionsObj.MakeMovePredictionLIS_Preview(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y, 0, -1, False)

                    For z2 = ShqList.Counter To 0 Step -1
                        If z2 = z Then
                            Continue For
                        End If
                        sftID = ShqList.Id(z2)
                        removeHis = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                        removeSHQunit = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(removeHis)
                        If removeSHQunit > -1 Then

                            ' With navy enabled and in use, a candidate on a different se1ai.iMap
                            ' island from the survivor is skipped in this step.
                            If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
                                If removeSHQunit > -1 AndAlso DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).AI AndAlso Not Me.iNotUsingNavy Then
                                    candidateIsland = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.UnitObj(removeSHQunit).X, data.UnitObj(removeSHQunit).Y)
                                    islandOfShq = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y)
                                    If candidateIsland <> islandOfShq Then
                                        removeSHQunit = -1
                                    End If
                                End If
                            End If


                            zonesLibVar = data.FindLibVar("zones", "SE_Data")
                            If removeSHQunit > -1 And sc2UnitNr > -1 Then
                                ' zone1 and lis1 are the zone keys under the candidate and the
                                ' survivor. candidateCity, undamaged, idxfriendlySlot and
                                ' keptWorker then hold their city and worker values from the zone
                                ' keys list. Each stays 0 when its unit stands outside any zone.
                                zone1 = data.MapObj(0).HexObj(data.UnitObj(removeSHQunit).X, data.UnitObj(removeSHQunit).Y).GetHexLibVarValue(zonesLibVar)
                                lis1 = data.MapObj(0).HexObj(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y).GetHexLibVarValue(zonesLibVar)
                                variable3 = 0
                                undamaged = 0
                                idxfriendlySlot = 0
                                candidateCity = 0
                                keptWorker = 0
                                capitalLocationId = 0
                                candidateLoc = 0
                                If zone1 > 0 Then
                                    candidateCity = Val(data.StringListObj(slotZoneKeys).GetData2(0, zone1, 1, "city", 2))
                                End If
                                If lis1 > 0 Then
                                    undamaged = Val(data.StringListObj(slotZoneKeys).GetData2(0, lis1, 1, "city", 2))
                                End If
                                If zone1 > 0 Then
                                    idxfriendlySlot = Val(data.StringListObj(slotZoneKeys).GetData2(0, zone1, 1, "worker", 2))
                                End If
                                If lis1 > 0 Then
                                    keptWorker = Val(data.StringListObj(slotZoneKeys).GetData2(0, lis1, 1, "worker", 2))
                                End If
                                ' capitalLocationId is column 12 of the current regime's row in
                                ' the regimes list. variable3 becomes 1 when the candidate stands
                                ' on that location, and then the rule below keeps it.
                                capitalLocationId = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(data.Turn).id, 12))
                                candidateLoc = data.MapObj(0).HexObj(data.UnitObj(removeSHQunit).X, data.UnitObj(removeSHQunit).Y).Location
                                If candidateLoc > -1 Then
                                    candidateLoc = data.LocObj(candidateLoc).ID
                                    If candidateLoc = capitalLocationId Then
                                        variable3 = 1
                                    End If
                                End If


                                ' VB evaluates And before Or. The candidate is therefore removable
                                ' when its zone city is lower, or when the city is equal and its
                                ' worker count is lower, and it is not on the capital. Example:
                                ' city 2 against 3 removes it, and 2 against 2 with workers 1
                                ' against 3 removes it. Equal city and equal workers keeps both.
                                If Not ((candidateCity < undamaged Or candidateCity <= undamaged And idxfriendlySlot < keptWorker) And variable3 = 0) Then
                                    removeSHQunit = -1
                                End If
                            End If

                            ' Removal also needs the candidate's hex inside the survivor's preview
                            ' reach. Before RemoveUnit, every unit and location that names the
                            ' candidate as HQ is repointed to the survivor, so they keep an HQ
                            ' after the merge.
                            If removeSHQunit > -1 AndAlso DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(removeSHQunit).X, data.UnitObj(removeSHQunit).Y) > 0 Then
                                ai.AddLog("Removing SHQ " & data.UnitObj(removeSHQunit).Name & ", because it is in the same LIS area as " & data.UnitObj(sc2UnitNr).Name)

                                ' The candidate's item amounts are added onto the survivor's item
                                ' list before the candidate is removed.
                                data.UnitObj(sc2UnitNr).items.list.AddWeight(data.UnitObj(removeSHQunit).items.list)

                                For k = 0 To data.UnitCounter
                                    If data.UnitObj(k).HQ = removeSHQunit Then
                                        data.UnitObj(k).HQ = sc2UnitNr
                                    End If
                                Next
                                For p = 0 To data.LocCounter
                                    If data.LocObj(p).HQ = removeSHQunit Then
                                        data.LocObj(p).HQ = sc2UnitNr
                                    End If
                                Next
                                data.RemoveUnit(removeSHQunit, Nothing, False)

                                ' sftID still holds the candidate's ID from the inner loop, so
                                ' this removes the candidate's entry from ShqList and leaves the
                                ' survivor in place.
                                ShqList.Remove(sftID)
                                changes1 = True
                                Exit For
                            End If
                        End If
                    Next z2
                End If
            Next z

            ' This island abandon step runs only with navy enabled and in use. It uses the full
            ' LIS move prediction from each survivor instead of the preview, and merges in the
            ' same way as the step above.
            If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled AndAlso Not Me.iNotUsingNavy Then

                For z = ShqList.Counter To 0 Step -1
                    sftID = ShqList.Id(z)
                    jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                    sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                    If sc2UnitNr > -1 Then
                        DrawMod.TGame.HandyFunctionsObj.MakeMovePredictionLIS(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y, 0, -1, False, False, False, 1, 999, False, False, False, -1)

                        For z2 = ShqList.Counter To 0 Step -1
                            If z2 = z Then
                                Continue For
                            End If
                            sftID = ShqList.Id(z2)
                            removeHis = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                            removeSHQunit = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(removeHis)

                            If removeSHQunit > -1 Then

                                ' Here undamaged holds his var 1025001 of the candidate. Only
                                ' candidates with -1 there, standing inside the survivor's reach,
                                ' are examined further.
                                undamaged = data.HistoricalUnitObj(removeHis).GiveHisVarValue(1025001)
                                If undamaged = -1 And DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(removeSHQunit).X, data.UnitObj(removeSHQunit).Y) > 0 Then
                                    If DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(removeSHQunit).X, data.UnitObj(removeSHQunit).Y) > 0 Then
                                        ' reportingUnits counts the candidate's own non-predefined
                                        ' subordinates that stand on the same iMap area as the
                                        ' candidate. The candidate is merged away only when that
                                        ' count is 0.
                                        reportingUnits = 0
                                        For p = 0 To data.UnitCounter
                                            If data.UnitObj(p).HQ = removeSHQunit And data.UnitObj(p).Regime = data.Turn And data.UnitObj(p).PreDef = -1 Then
                                                If iMap.Value(data.UnitObj(p).X, data.UnitObj(p).Y) = iMap.Value(data.UnitObj(removeSHQunit).X, data.UnitObj(removeSHQunit).Y) Then
                                                    reportingUnits = reportingUnits + 1
                                                End If
                                            End If
                                        Next
                                        If reportingUnits < 1 Then

                                            lis1 = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.UnitObj(removeSHQunit).X, data.UnitObj(removeSHQunit).Y)
                                            If lis1 > 0 Then
                                                ' Before removal, the regime key made of
                                                ' system_dlc2_abandon followed by the candidate's
                                                ' island number is set to 1 in the regime keys list.
                                                ' Example: island 4 gives the key
                                                ' system_dlc2_abandon4. Island 0 sets no key.
                                                data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, ("system_dlc2_abandon" & lis1.ToString), 2, 1, True)
                                            End If

                                            ai.AddLog("Removing ABANDON ISLAND's SHQ " & data.UnitObj(removeSHQunit).Name & ", because it is in the same LIS area as " & data.UnitObj(sc2UnitNr).Name)

                                            data.UnitObj(sc2UnitNr).items.list.AddWeight(data.UnitObj(removeSHQunit).items.list)

                                            For k = 0 To data.UnitCounter
                                                If data.UnitObj(k).HQ = removeSHQunit Then
                                                    data.UnitObj(k).HQ = sc2UnitNr
                                                End If
                                            Next
                                            For p = 0 To data.LocCounter
                                                If data.LocObj(p).HQ = removeSHQunit Then
                                                    data.LocObj(p).HQ = sc2UnitNr
                                                End If
                                            Next
                                            data.RemoveUnit(removeSHQunit, Nothing, False)

                                            ShqList.Remove(sftID)
                                            changes1 = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next z2
                    End If
                Next z
            End If

            ' In the road step, each populated zone with a location is paired with every neighbour
            ' whose zone belongs to the current regime and has a location. Helper_MakeRoad
            ' receives both locations and both zone keys.
            For ii1 = 0 To listb.Counter
                keyZone = listb.Id(ii1)
                undamaged = Val(data.StringListObj(slotZones).GetData(0, keyZone, 6))
                zone1 = ai.game.HandyFunctionsObj.GetLocationByID(undamaged)
                If zone1 > -1 Then
                    listd = DrawMod.TGame.EventRelatedObj.helper_GetZoneNeighbourSlots(keyZone)
                    For ii = 0 To listd.Counter
                        ' listd holds row indexes into the zones list. Column 0 of that row is the
                        ' neighbour's zone key, which is then used to look up its location and
                        ' home regime.
                        neighbourZone = Val(data.StringListObj(slotZones).Data(listd.Id(ii), 0))

                        undamaged = Val(data.StringListObj(slotZones).GetData(0, neighbourZone, 6))
                        homeRegime3 = Val(data.StringListObj(slotZones).GetData(0, neighbourZone, 8))
                        If data.RegimeObj(data.Turn).id = homeRegime3 Then
                            loc = ai.game.HandyFunctionsObj.GetLocationByID(undamaged)
                            If loc > -1 Then
                                roadMade = Helper_MakeRoad(zone1, loc, keyZone, neighbourZone)
                                If roadMade = True Then
                                    changes1 = True

                                    ' A new road changes connectivity, so the network is rebuilt
                                    ' at once. The road attempts that follow and the next pass's
                                    ' predictions then use the new network.
                                    DrawMod.TGame.ProcessingObj.LIS_SetNetwork(False, True, -1)
                                End If
                            End If
                        End If
                    Next ii
                End If
            Next ii1

            '' autofix SHQ null
            If DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).AI Then
                ' This HQ repair step runs over listb, with shqUnitNr holding the current HQ of
                ' each zone's location. A location with an HQ either keeps it or gets a
                ' replacement, and a location without one gets an HQ.
                For ii1 = 0 To listb.Counter

                    keyZone = listb.Id(ii1)
                    undamaged = Val(data.StringListObj(slotZones).GetData(0, keyZone, 6))
                    zone1 = ai.game.HandyFunctionsObj.GetLocationByID(undamaged)

                    shqUnitNr = data.LocObj(zone1).HQ
                    If zone1 > -1 And shqUnitNr > -1 Then
                        ' The preview runs from the location itself, so TempValue(0) tells whether
                        ' the current HQ, and later each candidate SHQ, is in reach of that
                        ' location.
                        DrawMod.TGame.HandyFunctionsObj.MakeMovePredictionLIS_Preview(data.LocObj(zone1).X, data.LocObj(zone1).Y, data.LocObj(zone1).Map, -1, False)
                        keepHq = True
                        ' With navy in use, an in-reach HQ on another island is dropped when the
                        ' location's island has economic level above 1, or the HQ's island has
                        ' level 1 or less. Example: a location on island 3 at level 2 with its HQ
                        ' on island 5 drops the HQ. At level 1 with the HQ's island at level 2, it
                        ' keeps it. Island 0 skips the test.
                        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
                            If Not Me.iNotUsingNavy AndAlso DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y) > 0 Then

                                jj = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.LocObj(zone1).X, data.LocObj(zone1).Y)
                                sc2UnitNr = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y)
                                If data.Turn = 6 And jj = 25 Then
                                    jj = jj
                                End If
                                If jj <> sc2UnitNr And jj > 0 And sc2UnitNr > 0 Then
                                    If DrawMod.TGame.DC2AIObj.se1ai.islandEconomicLevel(jj) > 1 Or DrawMod.TGame.DC2AIObj.se1ai.islandEconomicLevel(sc2UnitNr) <= 1 Then
                                        keepHq = False
                                    End If
                                End If

                            End If
                        End If

                        ' The HQ stays only when it is in reach and passed the island test.
                        ' Otherwise the location's HQ link is cleared and a replacement is
                        ' searched.
                        If DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y) > 0 And keepHq Then
                            jj = jj
                        Else
                            data.LocObj(zone1).HQ = -1

                            If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
                                If Not Me.iNotUsingNavy AndAlso data.LocObj(zone1).HQ = -1 Then
                                    ' PrioLevel 1 accepts only SHQs on the location's island, or
                                    ' cases where either island number is 0. PrioLevel 2 also
                                    ' accepts an SHQ from another island whose economic level is
                                    ' above 2. The first reachable accepted SHQ in ShqList order
                                    ' wins, and pass 2 is skipped once pass 1 has assigned one.
                                    For PrioLevel = 1 To 2
                                        For z = 0 To ShqList.Counter
                                            sftID = ShqList.Id(z)
                                            jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                                            sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                                            If sc2UnitNr > -1 Then
                                                shqAllowed = True

                                                lis1 = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.LocObj(zone1).X, data.LocObj(zone1).Y)
                                                islandOfShq = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y)
                                                If Not lis1 = islandOfShq And lis1 > 0 And islandOfShq > 0 Then
                                                    If DrawMod.TGame.DC2AIObj.se1ai.islandEconomicLevel(islandOfShq) <= 2 And PrioLevel = 2 Then
                                                        shqAllowed = False
                                                    End If
                                                    If PrioLevel = 1 Then
                                                        shqAllowed = False
                                                    End If
                                                End If
                                                If DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y) > 0 And shqAllowed Then
                                                    ai.AddLog("**Changed HQ of " & data.LocObj(zone1).Name & " to " & data.UnitObj(sc2UnitNr).Name)
                                                    data.LocObj(zone1).HQ = sc2UnitNr
                                                    shqUnitNr = sc2UnitNr

                                                    changes1 = True

                                                    Exit For
                                                End If
                                            End If
                                        Next z
                                        If data.LocObj(zone1).HQ > -1 Then Exit For
                                    Next PrioLevel
                                End If
                            End If

                            ' As a last resort, the first SHQ in list order whose hex is in reach
                            ' is taken, with no island test. This is also the only search when
                            ' navy is disabled or unused.
                            If data.LocObj(zone1).HQ = -1 Then
                                For z = 0 To ShqList.Counter
                                    sftID = ShqList.Id(z)
                                    jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                                    sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                                    If sc2UnitNr > -1 Then
                                        If DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y) > 0 Then

                                            ai.AddLog("Changed HQ of " & data.LocObj(zone1).Name & " to " & data.UnitObj(sc2UnitNr).Name)
                                            data.LocObj(zone1).HQ = sc2UnitNr

                                            changes1 = True

                                            Exit For
                                        End If
                                    End If
                                Next z
                            End If

                        End If
                    ElseIf shqUnitNr = -1 And zone1 > -1 Then
                        ' A location with no HQ goes through the same search: first the
                        ' island-aware passes when navy is in use, then the first reachable SHQ if
                        ' shqUnitNr is still -1.
                        DrawMod.TGame.HandyFunctionsObj.MakeMovePredictionLIS_Preview(data.LocObj(zone1).X, data.LocObj(zone1).Y, data.LocObj(zone1).Map, -1, False)
                        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
                            If Not Me.iNotUsingNavy AndAlso data.LocObj(zone1).HQ = -1 Then
                                For PrioLevel = 1 To 2
                                    For z = 0 To ShqList.Counter
                                        sftID = ShqList.Id(z)
                                        jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                                        sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                                        If sc2UnitNr > -1 Then
                                            shqAllowed = True

                                            lis1 = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.LocObj(zone1).X, data.LocObj(zone1).Y)
                                            islandOfShq = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y)
                                            If Not lis1 = islandOfShq And lis1 > 0 And islandOfShq > 0 Then
                                                If DrawMod.TGame.DC2AIObj.se1ai.islandEconomicLevel(islandOfShq) <= 2 And PrioLevel = 2 Then
                                                    shqAllowed = False
                                                End If
                                                If PrioLevel = 1 Then
                                                    shqAllowed = False
                                                End If
                                            End If
                                            If DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y) > 0 And shqAllowed Then
                                                ai.AddLog("**Changed HQ of " & data.LocObj(zone1).Name & " to " & data.UnitObj(sc2UnitNr).Name)
                                                data.LocObj(zone1).HQ = sc2UnitNr
                                                shqUnitNr = sc2UnitNr

                                                changes1 = True

                                                Exit For
                                            End If
                                        End If
                                    Next z
                                Next PrioLevel
                            End If

                        End If

                        If shqUnitNr = -1 Then
                            For z = 0 To ShqList.Counter
                                sftID = ShqList.Id(z)
                                jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                                sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                                If sc2UnitNr > -1 Then
                                    If DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y) > 0 Then


                                        ai.AddLog("Changed HQ of " & data.LocObj(zone1).Name & " to " & data.UnitObj(sc2UnitNr).Name)
                                        data.LocObj(zone1).HQ = sc2UnitNr
                                        shqUnitNr = sc2UnitNr

                                        changes1 = True
                                        Exit For
                                    End If
                                End If
                            Next z
                        End If
                    End If

                    ' Without navy, a location still lacking an HQ gets a new SHQ at its hex. The
                    ' code takes data.UnitCounter, the highest unit index, as the unit that
                    ' Helper_AddShq just created.
                    If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled = False AndAlso data.LocObj(zone1).HQ = -1 Then

                        DrawMod.TGame.EventRelatedObj.Helper_AddShq(data.Turn, data.LocObj(zone1).X, data.LocObj(zone1).Y)
                        ai.AddLog("Added SHQ for " & data.LocObj(zone1).Name & ".")

                        data.LocObj(zone1).HQ = data.UnitCounter
                        changes1 = True
                    End If

                Next ii1

            End If

            ' This island step runs for AI regimes with navy enabled and in use. A location is
            ' handled when it has no HQ and its island allows a new SHQ, or when its island has
            ' economic level above 0 and is flagged as needing a new SHQ. In the second case the
            ' location is handled even if it already has an HQ.
            If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled AndAlso DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).AI AndAlso Not Me.iNotUsingNavy Then

                For ii1 = 0 To listc.Counter

                    keyZone = listc.Id(ii1)
                    undamaged = Val(data.StringListObj(slotZones).GetData(0, keyZone, 6))
                    zone1 = ai.game.HandyFunctionsObj.GetLocationByID(undamaged)
                    shqUnitNr = data.LocObj(zone1).HQ

                    If zone1 > -1 Then
                        ' variable3 is an Integer here, so True stores -1 and False stores 0, and
                        ' the combined test treats any non-zero value as true. A location on
                        ' island 0 never satisfies either case.
                        variable3 = True
                        UnitCountry = False
                        If data.LocObj(zone1).X = 32 And data.LocObj(zone1).Y = 62 Then
                            ii1 = ii1
                        End If
                        jj = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.LocObj(zone1).X, data.LocObj(zone1).Y)
                        If jj > 0 Then
                            If Me.islandNewSHQAllowed(jj) = False Then
                                variable3 = False
                            End If
                        Else
                            variable3 = False
                        End If
                        If jj = 1 Then
                            ii1 = ii1
                        End If
                        If jj > 0 AndAlso Me.islandEconomicLevel(jj) > 0 AndAlso Me.islandMustHaveNewSHQ(jj) Then
                            UnitCountry = True

                        End If
                        If data.LocObj(zone1).HQ = -1 And variable3 Or UnitCountry Then

                            DrawMod.TGame.HandyFunctionsObj.MakeMovePredictionLIS_Preview(data.LocObj(zone1).X, data.LocObj(zone1).Y, data.LocObj(zone1).Map, -1, False)
                            existingShqFound = False
                            For o = 0 To data.UnitCounter
                                ' The first own non-predefined unit of historical type 8 in unit
                                ' index order, on the same island and within reach of the
                                ' location, becomes the location's HQ.
                                If data.UnitObj(o).Regime = data.Turn AndAlso data.UnitObj(o).PreDef = -1 AndAlso data.UnitObj(o).Historical > -1 AndAlso data.HistoricalUnitObj(data.UnitObj(o).Historical).Type = 8 Then
                                    sc2UnitNr = o
                                    If sc2UnitNr > -1 Then
                                        lis1 = DrawMod.TGame.DC2AIObj.se1ai.iMap.Value(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y)
                                        If lis1 = jj AndAlso DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y) > 0 Then
                                            existingShqFound = True
                                            ' Clearing islandMustHaveNewSHQ stops later locations
                                            ' on the same island from forcing another SHQ during
                                            ' this call.
                                            islandMustHaveNewSHQ(jj) = False
                                            ai.AddLog("----Set existing SHQ (" & data.UnitObj(sc2UnitNr).Name & ") for " & data.LocObj(zone1).Name & " (isl=" & jj.ToString & ").")
                                            data.LocObj(zone1).HQ = sc2UnitNr
                                            loc = data.UnitObj(sc2UnitNr).Historical
                                            ' His var 1025005 of the assigned SHQ is set to the
                                            ' current round. The unused SHQ cleanup at the end
                                            ' skips any SHQ whose stored round is not below the
                                            ' current round.
                                            data.HistoricalUnitObj(loc).SetHisVarValue(1025005, data.Round)
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                            If existingShqFound = False Then
                                If UnitCountry Then
                                    jj = jj
                                End If
                                islandMustHaveNewSHQ(jj) = False
                                ' As in the non-navy case, the new SHQ is taken to be unit
                                ' data.UnitCounter. It gets the same round stamp, so the cleanup
                                ' keeps it this round.
                                DrawMod.TGame.EventRelatedObj.Helper_AddShq(data.Turn, data.LocObj(zone1).X, data.LocObj(zone1).Y)
                                ai.AddLog("----Added SHQ for " & data.LocObj(zone1).Name & ".")
                                data.LocObj(zone1).HQ = data.UnitCounter
                                loc = data.UnitObj(data.UnitCounter).Historical
                                data.HistoricalUnitObj(loc).SetHisVarValue(1025005, data.Round)

                            End If
                        End If
                    End If
                Next ii1

            End If

            ' zoneMap copies the zones lib var of each hex on map 0, with indexes 0 to MapWidth
            ' and 0 to MapHeight inclusive. It is read below at each SHQ's position.
            Dim zoneMap As Integer(,) = New Integer(DrawMod.TGame.Data.MapObj(0).MapWidth, DrawMod.TGame.Data.MapObj(0).MapHeight) {}

            variable3 = data.FindLibVar("zones", "SE_Data")
            For homeRegime = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
                For homeRegime3 = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                    zoneMap(homeRegime, homeRegime3) = data.MapObj(0).HexObj(homeRegime, homeRegime3).GetHexLibVarValue(variable3)

                Next homeRegime3
            Next homeRegime


            jj = 0
            ' newTemp(z) holds a clone of SHQ z's items. The reinforcement checks draw down this
            ' clone instead of the SHQ's items list, so several requests against one SHQ compete
            ' for the same stock.
            ReDim newTemp(ShqList.Counter + 10)

            For z = 0 To ShqList.Counter
                sftID = ShqList.Id(z)
                jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                newTemp(z) = DrawMod.TGame.Data.UnitObj(sc2UnitNr).items.Clone

            Next z

            ' PrioLevel 1 reads only column 12 of each OOB type row, and PrioLevel 2 reads columns
            ' 13 to 21. Both levels share newTemp, so level 1 requests take their items first.
            For PrioLevel = 1 To 2

                For z = 0 To ShqList.Counter
                    sftID = ShqList.Id(z)
                    jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                    sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)

                    DrawMod.TGame.HandyFunctionsObj.MakeMovePredictionLIS(data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y, data.UnitObj(sc2UnitNr).Map, -1, False, False, False, 0, 999, False, False, False, -1)

                    Dim C2toeList = New SimpleList
                    For p = 0 To data.UnitCounter
                        ' Only the current regime's non-predefined units below type 8 that report
                        ' directly to this SHQ are checked. They also need his var 11 below 1 and
                        ' a positive OOB type in his var 1.
                        If data.UnitObj(p).Historical > -1 AndAlso data.UnitObj(p).PreDef = -1 AndAlso data.UnitObj(p).Regime = data.Turn AndAlso data.HistoricalUnitObj(data.UnitObj(p).Historical).Type < 8 AndAlso data.UnitObj(p).HQ = sc2UnitNr Then

                            sc2group = data.HistoricalUnitObj(data.UnitObj(p).Historical).GiveHisVarValue(11)
                            subordinateOobType = data.HistoricalUnitObj(data.UnitObj(p).Historical).GiveHisVarValue(1)
                            undamaged = data.HistoricalUnitObj(data.UnitObj(p).Historical).GiveHisVarValue(3)

                            If sc2group < 1 And subordinateOobType > 0 Then
                                Dim toeItemList = New SimpleList
                                Dim availableItemList = New SimpleList
                                jj = data.StringListObj(slotOobTypes).FindRow(0, subordinateOobType)

                                Dim orderedMaxCount As Integer = 0
                                Dim unitsInTOE As Integer = 0
                                If jj > -1 Then
                                    ' orderedMaxCount starts from column 8 of the OOB row. When no
                                    ' row matches the type, this unit adds no entries.
                                    orderedMaxCount = Val(data.StringListObj(slotOobTypes).Data(jj, 8))

                                    If PrioLevel = 1 Then
                                        firstCol = 12
                                        lastCol = 12
                                    End If
                                    If PrioLevel = 2 Then
                                        firstCol = 13
                                        lastCol = 21
                                    End If


                                    For ii = firstCol To lastCol
                                        unitSfType = Val(data.StringListObj(slotOobTypes).Data(jj, ii))
                                        If unitSfType > 0 Then
                                            toeItemList.AddWeight(unitSfType, 1, 0, 0, 0, 0, 0, True, False, False)
                                            unitsInTOE += 1
                                        End If
                                    Next

                                    ' availableItemList counts, by the sf type in his var 2, every
                                    ' own unit sharing this unit's his var 3 value and OOB type.
                                    ' Removing it from toeItemList and dropping weights of 0 or
                                    ' less leaves the column types not yet present. Example:
                                    ' columns list 5, 7 and 9, and units of types 5 and 9 exist,
                                    ' so 7 is left.
                                    For ii = 0 To data.UnitCounter
                                        sc2group = data.UnitObj(ii).Historical
                                        If sc2group > -1 AndAlso data.UnitObj(ii).PreDef = -1 AndAlso data.UnitObj(ii).Regime = data.Turn Then
                                            unitOobType = data.HistoricalUnitObj(sc2group).GiveHisVarValue(1)
                                            unitSfType = data.HistoricalUnitObj(sc2group).GiveHisVarValue(2)
                                            pr = data.HistoricalUnitObj(sc2group).GiveHisVarValue(3)
                                            If undamaged = pr AndAlso unitOobType = subordinateOobType Then
                                                availableItemList.AddWeight(unitSfType, 1, 0, 0, 0, 0, 0, True, False, False)
                                            End If
                                        End If
                                    Next
                                    toeItemList.RemoveWeight(availableItemList)
                                    toeItemList.removeWeight0orLower()
                                    If unitsInTOE > 0 Then
                                        ' The column 8 count is split across the types listed in
                                        ' the columns and rounded up. Example: 10 over 3 types
                                        ' gives 4. With no types listed it keeps the full value.
                                        orderedMaxCount = Math.Ceiling(orderedMaxCount / unitsInTOE)
                                    End If
                                    'toeList will now be the items not in availableList

                                    If toeItemList.Counter > -1 Then
                                        For ii = 0 To toeItemList.Counter
                                            ' Each missing type becomes an entry with the type as
                                            ' Id, the unit index p as weight and the per-type
                                            ' count as Data1.
                                            C2toeList.Add(toeItemList.Id(ii), p, orderedMaxCount, 0, 0, 0, 0, False, False)
                                        Next

                                    End If
                                End If
                            End If
                        End If
                    Next
                    cnt3 = 4
                    ' At most five entries per SHQ and level are processed, indexes 0 to 4, in the
                    ' order they were added. An empty list runs no iterations.
                    For R = 0 To Min(cnt3, C2toeList.Counter)
                        missingType = C2toeList.Id(R)
                        slotMaxCount = C2toeList.Data1(R)
                        u = C2toeList.Weight(R)
                        h = data.UnitObj(u).Historical
                        unitOobType = data.HistoricalUnitObj(h).GiveHisVarValue(1)
                        ' The missing type is expanded to its reinforcement list, then to sf types
                        ' for RegimeId, then to the items those types need. The weights in
                        ' reinfItems are the required amounts.
                        toeReinfList = DrawMod.TGame.EventRelatedObj.Helper_GetReinfListForToe(missingType)
                        reinfSfTypes = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(toeReinfList, True, True, True, True, RegimeId, False, True, Nothing, False)
                        reinfItems = DrawMod.TGame.EventRelatedObj.Helper_ItemList_ForSFTypeList(reinfSfTypes, False, 1.0F, -1)
                        heldSum = 0
                        neededSum = 0
                        minHeld = 99999999
                        minHeldNeed = 0
                        ' Coverage comes from the item with the smallest stock on hand, each stock
                        ' capped at what is required, not from the lowest ratio. Example: A needs
                        ' 10 with 6 held and B needs 2 with 2 held. The smallest capped stock is
                        ' B's 2 of 2, giving 100 although A is at 60%. An empty item list leaves
                        ' minHeldNeed at 0 and coverage at 100.
                        For j = 0 To reinfItems.Counter
                            heldCount = newTemp(z).list.FindWeight(reinfItems.Id(j), -1, -1, -1, -1, -1)
                            If heldCount > reinfItems.Weight(j) Then
                                heldCount = reinfItems.Weight(j)
                            End If
                            heldSum += heldCount
                            neededSum += reinfItems.Weight(j)
                            If minHeld > heldCount Then
                                minHeld = heldCount
                                minHeldNeed = reinfItems.Weight(j)
                            End If
                        Next j
                        For j = 0 To reinfSfTypes.Counter
                            TSget1Cost += data.SFTypeObj(reinfSfTypes.Id(j)).Weight * reinfSfTypes.Weight(j)
                        Next

                        ' The required items come out of the clone whether or not the request goes
                        ' ahead. A later entry for the same SHQ is therefore measured against the
                        ' reduced stock, and items that reach 0 are dropped.
                        newTemp(z).list.RemoveWeight(reinfItems)
                        newTemp(z).list.removeWeight0orLower()

                        coveragePercent = 100
                        If minHeldNeed > 0 Then
                            ' CInt rounds halves to the nearest even number. Example: 5 of 8 gives
                            ' 62.5, which becomes 62 and stays below the 66 threshold. 2 of 3
                            ' gives 66.67, which becomes 67 and passes.
                            coveragePercent = CInt((minHeld * 100) / minHeldNeed)
                        End If
                        If coveragePercent > 100 Then
                            coveragePercent = 100
                        End If


                        ' iii packs the unit index and the missing type into one number for the
                        ' event. Example: unit 37 with type 12 gives 370012. The two parts stay
                        ' separable only while the type is below 10000.
                        iii = u * 10000 + missingType


                        If coveragePercent >= 66 Then
                            zx = data.UnitObj(sc2UnitNr).X
                            ys = data.UnitObj(sc2UnitNr).Y
                            ' The event runs only if the SHQ stands in a zone whose location
                            ' exists and its hex holds fewer than 24 units.
                            If zoneMap(zx, ys) > 0 Then
                                shqLocId = Val(DrawMod.TGame.Data.StringListObj(slotZones).GetData(0, zoneMap(zx, ys), 6))
                                idx = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(shqLocId)
                                If idx > -1 AndAlso data.MapObj(0).HexObj(zx, ys).UnitCounter < 24 Then

                                    ' The hex and zone go in as X, Y and ZONE keys of the
                                    ' SE_Present string list with ID 165, after IO_AddClear.
                                    ' SelectX and SelectY are set to the same hex.
                                    zone1 = DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Present", 165, 0, 0)
                                    stringListNr = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(zone1)
                                    DrawMod.TGame.EventRelatedObj.IO_AddClear()
                                    DrawMod.TGame.EventRelatedObj.ExecKey(zone1, "X", zx.ToString, "", "")
                                    DrawMod.TGame.EventRelatedObj.ExecKey(zone1, "Y", ys.ToString, "", "")

                                    DrawMod.TGame.SelectX = zx
                                    DrawMod.TGame.SelectY = ys
                                    DrawMod.TGame.EventRelatedObj.ExecKey(zone1, "ZONE", zoneMap(zx, ys).ToString, "", "")
                                    DrawMod.TGame.EditObj.UDSAddInput("CHOICE", 0)
                                    DrawMod.TGame.EditObj.UDSAddInput("CHOICE2", 0)

                                    ' CHOICE and CHOICE2 are set to 0. The packed request goes in
                                    ' under CHOICE4 at PrioLevel 1 and under CHOICE3 at PrioLevel
                                    ' 2.
                                    If PrioLevel = 2 Then
                                        DrawMod.TGame.EditObj.UDSAddInput("CHOICE3", iii)
                                    End If
                                    If PrioLevel = 1 Then
                                        DrawMod.TGame.EditObj.UDSAddInput("CHOICE4", iii)
                                    End If
                                    reinfEvent = DrawMod.TGame.EventRelatedObj.CheckGetEventByLib("SE_Present", 522, 0, 0)

                                    ' The SE_Present library event with ID 522 is run directly.
                                    ' Setting changes1 then causes another pass, which reruns the
                                    ' stage, merge and HQ steps on the changed state.
                                    DrawMod.TGame.EventRelatedObj.DoCheckSpecificEvent(reinfEvent, 0, -1, -1, -1, 0, 0, 0, 0, False)
                                    changes1 = True
                                Else
                                    changes1 = changes1
                                End If
                            End If
                        End If
                    Next

                Next z
            Next PrioLevel
            ' The cap is checked after a full pass, so at most ten passes run even if changes keep
            ' occurring.
            If tempLoop > 9 Then
                Exit Do
            End If
        Loop

        tempLoop = 0
        changes2 = True

        ' This assignment loop redoes subordinate HQ links by reach from each SHQ. It repeats
        ' while any link changed, up to ten passes.
        Do While changes2
            changes2 = False

            For z = ShqList.Counter To 0 Step -1
                sftID = ShqList.Id(z)
                jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                If sc2UnitNr > -1 Then

                    ' MakeMovePrediction2 from the SHQ fills TempValue(0). In this loop a value
                    ' above 999 counts as out of reach and a value below 999 as in reach. A hex at
                    ' exactly 999 is neither detached nor attached.
                    DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(data.Turn, 9, 0, 999, data.UnitObj(sc2UnitNr).X, data.UnitObj(sc2UnitNr).Y, 0, False, True, False, True, True, True, True, False, False, True, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 199, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                    For p = 0 To data.UnitCounter
                        If data.UnitObj(p).X = 7 And data.UnitObj(p).Y = 13 Then
                            jj = jj
                        End If
                        homeRegime3 = data.UnitObj(p).Historical
                        leaveUnitAlone = False
                        ' With navy enabled, some own units are left untouched by this loop: those
                        ' with a naval target, those whose HQ has one, and those on a different
                        ' iMap area from their HQ.
                        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled AndAlso homeRegime3 > -1 AndAlso data.UnitObj(p).PreDef = -1 AndAlso data.UnitObj(p).Regime = data.Turn Then

                            If data.UnitObj(p).AINavtargetX > -1 Then
                                leaveUnitAlone = True
                            End If
                            If Not data.UnitObj(p).IsHQ AndAlso data.UnitObj(p).HQ > -1 Then
                                If data.UnitObj(data.UnitObj(p).HQ).AINavtargetX > -1 Then
                                    leaveUnitAlone = True
                                ElseIf iMap.Value(data.UnitObj(p).X, data.UnitObj(p).Y) <> iMap.Value(data.UnitObj(data.UnitObj(p).HQ).X, data.UnitObj(data.UnitObj(p).HQ).Y) Then
                                    leaveUnitAlone = True
                                End If
                            End If
                        End If

                        If homeRegime3 > -1 AndAlso data.UnitObj(p).PreDef = -1 AndAlso data.UnitObj(p).Regime = data.Turn AndAlso leaveUnitAlone = False AndAlso data.HistoricalUnitObj(homeRegime3).Type < 8 Then
                            ' A unit of this SHQ standing out of its reach is detached. A later
                            ' SHQ in the same pass can then pick it up if the unit lies within
                            ' that SHQ's reach.
                            If data.UnitObj(p).HQ = sc2UnitNr AndAlso DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(p).X, data.UnitObj(p).Y) > 999 Then
                                data.UnitObj(p).HQ = -1

                                changes2 = True
                            End If
                            If data.UnitObj(p).HQ > -1 Then

                                textHistorical = data.UnitObj(data.UnitObj(p).HQ).Historical
                                unitHq = data.UnitObj(p).HQ
                                ' This handles a unit under a regular HQ of type 5 or below. It
                                ' applies when, by this SHQ's prediction, the HQ's hex is beyond
                                ' 999 while the unit's own hex is below 999.
                                If textHistorical > -1 AndAlso data.HistoricalUnitObj(textHistorical).Type <= 5 Then
                                    If DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(unitHq).X, data.UnitObj(unitHq).Y) > 999 Then
                                        If DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(p).X, data.UnitObj(p).Y) < 999 Then
                                            UnitCountry = False
                                            ' UnitCountry marks units that are only detached:
                                            ' grouped units with his var 11 above 0, units whose
                                            ' OOB row has a positive column 4, and units with no
                                            ' OOB type. Every other unit becomes a battle group.
                                            ' It gets a BG name prefix, his vars 1 and 2 set to 0,
                                            ' BattleGroup set to 1 and the small graphic of the
                                            ' regime's template.
                                            If data.HistoricalUnitObj(homeRegime3).GiveHisVarValue(11) > 0 Then
                                                UnitCountry = True
                                            End If
                                            subordinateOobType = data.HistoricalUnitObj(homeRegime3).GiveHisVarValue(1)
                                            If subordinateOobType > 0 Then
                                                oobColumn4Value = Val(data.StringListObj(slotOobTypes).GetData(0, subordinateOobType, 4))
                                                If oobColumn4Value > 0 Then
                                                    UnitCountry = True
                                                End If
                                            Else
                                                UnitCountry = True
                                            End If
                                            If UnitCountry Then
                                                data.UnitObj(p).HQ = -1
                                            Else
                                                ' Zeroing his var 1 sends a converted unit down the
                                                ' detach-only branch on any later check, so this
                                                ' path adds the BG prefix only once.
                                                data.HistoricalUnitObj(homeRegime3).Name = "BG " & data.HistoricalUnitObj(homeRegime3).Name
                                                data.UnitObj(p).Name = data.HistoricalUnitObj(homeRegime3).Name
                                                data.HistoricalUnitObj(homeRegime3).SetHisVarValue(1, 0)
                                                data.HistoricalUnitObj(homeRegime3).SetHisVarValue(2, 0)
                                                data.HistoricalUnitObj(homeRegime3).BattleGroup = 1

                                                idxfriendlySlot = DrawMod.TGame.HandyFunctionsObj.GetBattlegroupTemplate(data.Turn)
                                                data.UnitObj(p).HQ = -1
                                                data.HistoricalUnitObj(homeRegime3).SmallGfx = data.HistoricalUnitObj(idxfriendlySlot).SmallGfx
                                            End If

                                            changes2 = True
                                        End If
                                    End If
                                End If
                            End If
                            ' Any unit still without an HQ, whether detached above or earlier, is
                            ' attached to the current SHQ when its hex is within this SHQ's reach.
                            If data.UnitObj(p).HQ = -1 Then
                                sftID = ShqList.Id(z)
                                jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(sftID)
                                sc2UnitNr = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                                If DrawMod.TGame.EditObj.TempValue(0).Value(data.UnitObj(p).X, data.UnitObj(p).Y) < 999 Then
                                    data.UnitObj(p).HQ = sc2UnitNr
                                    changes2 = True
                                End If
                            End If
                        End If
                    Next
                End If
            Next z
            tempLoop += 1
            If tempLoop > 9 Then
                Exit Do
            End If
        Loop

        ' Once the assignment loop ends, RuleVar 521 is set to 1. Each of the current regime's
        ' non-predefined units then gets his var 71 set to 100 and his var 72 set to 10.
        DrawMod.TGame.Data.RuleVar(521) = 1

        For z = 0 To data.UnitCounter
            textHistorical = data.UnitObj(z).Historical
            If textHistorical > -1 AndAlso data.UnitObj(z).PreDef = -1 AndAlso data.UnitObj(z).Regime = data.Turn Then
                data.HistoricalUnitObj(textHistorical).SetHisVarValue(71, 100)
                data.HistoricalUnitObj(textHistorical).SetHisVarValue(72, 10)
            End If
        Next

        ' Indexes 0 to 8 of both temporary preview arrays are zeroed on every hex of map 0.
        For x = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For s = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                For idx = 0 To 8
                    DrawMod.TGame.Data.MapObj(0).HexObj(x, s).tempPreviewLIS(idx) = 0
                    DrawMod.TGame.Data.MapObj(0).HexObj(x, s).tempPreviewAssetLIS(idx) = 0

                Next

            Next
        Next

        unusedShqList = New SimpleList
        ' usedShqList starts as every listed SHQ. It then adds the top HQ of each own unit that
        ' sits under a regular HQ, when that top HQ has type 8 or more. An own SHQ with no HQ of
        ' its own that is missing from this list counts as unused.
        usedShqList = ShqList.Clone
        For p = 0 To data.UnitCounter
            If data.UnitObj(p).PreDef = -1 AndAlso data.UnitObj(p).Regime = data.Turn AndAlso data.UnitObj(p).HQ > -1 Then
                textHistorical = data.UnitObj(p).Historical
                If textHistorical > -1 AndAlso data.HistoricalUnitObj(textHistorical).Type <= 5 Then
                    z = DrawMod.TGame.HandyFunctionsObj.GetTopHQ(p)
                    If z > -1 Then
                        textHistorical = data.UnitObj(z).Historical
                        If data.HistoricalUnitObj(textHistorical).Type >= 8 Then
                            usedShqList.AddWeight(data.HistoricalUnitObj(textHistorical).ID, 1, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If
            End If
        Next

        For p = 0 To data.UnitCounter
            If data.UnitObj(p).PreDef = -1 AndAlso data.UnitObj(p).Regime = data.Turn AndAlso data.UnitObj(p).HQ = -1 Then
                textHistorical = data.UnitObj(p).Historical
                If textHistorical > -1 AndAlso data.HistoricalUnitObj(textHistorical).Type >= 8 Then
                    If usedShqList.FindNr(data.HistoricalUnitObj(textHistorical).ID, -1, -1, -1, -1, -1) = -1 Then
                        unusedShqList.AddWeight(data.HistoricalUnitObj(textHistorical).ID, 1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            End If
        Next

        If unusedShqList.Counter > -1 Then
            For p = 0 To unusedShqList.Counter
                textHistorical = unusedShqList.Id(p)
                jj = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(textHistorical)
                If jj > -1 Then
                    usedRound = data.HistoricalUnitObj(jj).GiveHisVarValue(1025005)
                    homeRegime = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(jj)
                    ' An unused SHQ is removed only when his var 1025005 is below the current
                    ' round, and the island step sets that var when it assigns or creates an SHQ.
                    ' Its items go to the HQ of the location under it when there is one. Otherwise
                    ' no items are moved before removal.
                    If homeRegime > -1 And usedRound < data.Round Then
                        loc = data.MapObj(0).HexObj(data.UnitObj(homeRegime).X, data.UnitObj(homeRegime).Y).Location
                        ii1 = -1
                        If loc > -1 AndAlso data.LocObj(loc).HQ > -1 Then
                            ii1 = data.LocObj(loc).HQ
                        End If
                        If ii1 > -1 Then
                            ai.AddLog("Removing COMPLETELY UNUSED SHQ " & data.UnitObj(homeRegime).Name & ", and adding any items to " & data.UnitObj(ii1).Name)
                            data.UnitObj(ii1).items.list.AddWeight(data.UnitObj(homeRegime).items.list)
                        End If
                        data.RemoveUnit(homeRegime, Nothing, False)

                    End If

                End If
            Next
        End If
        ' The log is written under this name only on the AI path that reaches the end of the
        ' method.
        ai.WriteLog("0000_SetSHQGroupAndStages")
    End Sub


End Class
