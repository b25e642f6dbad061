Partial Public Class Shadow_Strategic_AI
    ''' <summary>
    ''' Relies on the island analysis fields (iMap, islandSHQNr, islandEconomicLevel,
    ''' islandFriendlyTroops, islandEnemyTroops, islandX/islandY, islandrealPort* and the slot
    ''' fields) being filled for the current turn before it is called. Contract rows are matched on
    ''' RegimeId, while hex and unit ownership is tested against data.Turn throughout.
    ''' </summary>
    Public Sub DoOceansAnalysis_MTH_Contracts()
        ' Name under which the collected AI log is written by ai.WriteLog at the very end of the
        ' method.
        Dim lTempLog As String = "8002_DoOceansAnalysis_MTH_Contracts"
        'This function will handle:
        '- Build an import/export needs list for every island.
        '- Add needs for units heading to another island.
        '- Cancel existing contracts that have become too risky.
        '- Take into account and subtract the delivery points already being contracted.
        '- Buy new maritime contracts.
        '- Place, upgrade and downgrade ports.

        Dim x As Integer, y As Integer
        Dim slotcounter As Integer, indexer As Integer, dirIndex As Integer
        Dim tempvalue As Integer, tempvalue2 As Integer, tempvalue3 As Integer, tempvalue4 As Integer, tempvalue5 As Integer
        Dim tempslot As Integer
        Dim portBlocked As Integer
        Dim tempid As Integer
        Dim targetNodeKey As Integer
        Dim tempType As Integer
        Dim contractType As Integer
        Dim contractLIS As Integer
        Dim startRound As Integer
        Dim endRound As Integer
        Dim hexX As Integer, hexY As Integer, hexX2 As Integer, hexY2 As Integer
        Dim neighbourHex As Coordinate

        ' Stored in the shared slotRegimes field rather than a local, so the regime table slot
        ' resolved here is also what other members of the class read afterwards.
        slotRegimes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))

        ' The capital id comes from column 12 of this regime's row in the regime list and is then
        ' resolved to a location index.
        Dim regimeCapitalId As Integer = CInt(Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 12)))
        Dim regimeCapitalLocation As Integer = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(regimeCapitalId)

        ' Slot indexes for the trade, navy and data string lists are resolved once per call by
        ' library name and id. Every later lookup of sea trade zones, ships, contracts, assets and
        ' landscape factors goes through these locals.
        Dim slotSeaTradeZones As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim slotTradeHouses As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim slotTraderShips As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim slotTraderContracts As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim slotContracts As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Navy", 555, 0, 0))
        Dim slotAssets As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))
        Dim slotLandscapeTypes As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 371, 0, 0))

        ' iWar is rebuilt from scratch on every call. Regimes are added to it only in the
        ' contract-buying phase, when a landing hex belongs to a regime that fails the diplomatic
        ' test.
        iWar = New SimpleList

        ' Reset here and raised later only when a contract for one of the first three entries of
        ' the sorted need list cannot be afforded.
        iContractCreditsMissing = 0

        ' The log is cleared at the start and again after writing, so the written log holds only
        ' this call's entries.
        ai.ClearLog()
        ai.AddLog("DoOceansAnalysis_MTH_Contracts")

        'Give the AI some extra credits, more on higher difficulty.
        tempvalue = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2)))
        ' A stipend is added on every call: a base of 75 plus a difficulty bonus. For example,
        ' diff 20 gives 75 + 300 = 375 extra credits. A diff value other than 0, 10, 20 or 30 and
        ' above gets only the base 75.
        Dim diff As Integer = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2)))
        tempvalue += 75
        If diff = 0 Then
            tempvalue += 75
        ElseIf diff = 10 Then
            tempvalue += 150
        ElseIf diff = 20 Then
            tempvalue += 300
        ElseIf diff >= 30 Then
            tempvalue += 500
        End If
        ' The credits are written back before any spending, so every later read of the credit key
        ' (CrdAvAI, the port phase) already includes the stipend.
        DrawMod.TGame.Data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, tempvalue, False)

        '------------------------------------------------------
        'START BUILDING SEA INDEX PER ZONE

        Dim AIP As New AIMatrix(ai)         'Matrix to hold the zone indexes
        ' Map loops in this method run from 0 to MapWidth and from 0 to MapHeight inclusive.
        Dim AtsMapWidth As Integer = data.MapObj(0).MapWidth
        Dim AtsMapHeight As Integer = data.MapObj(0).MapHeight

        With data
            ' Library variable index for the per-hex sea zone number. It is read once and reused
            ' for every AIP value set below.
            tempvalue2 = .FindLibVar("Zones", "SE_Data")
        End With

        ' Upper bound for the island-indexed arrays created below. Island numbers come from iMap,
        ' and the code treats values of 0 and below as "no island" throughout.
        Dim highestIslandNr As Integer = 0

        ' AIP takes each hex's "Zones" library value, which is its sea zone number. highestIslandNr
        ' takes the highest island number in iMap, and it sizes the island arrays below.
        For x = 0 To AtsMapWidth
            For y = 0 To AtsMapHeight
                AIP.Value(x, y) = data.MapObj(0).HexObj(x, y).GetHexLibVarValue(tempvalue2)
                If iMap.Value(x, y) > highestIslandNr Then
                    highestIslandNr = iMap.Value(x, y)
                End If
            Next
        Next

        'CREATE FOR EVERY ISLAND PART OF A LIS, THE LIS, AND DISTRIBUTE IT TO NEARBY HEXES

        ai.AddLog("")
        ai.AddLog("Islands part of Logistical System")

        ' For each hex, the best historic LIS total. Later it is used only as a mask test in the
        ' attached-island step (hexes with LISMapTotal above 0).
        Dim LISMapTotal As New AIMatrix(DrawMod.TGame.DC2AIObj)
        ' For each hex, the spare LIS points: current points minus a fifth of the historic total,
        ' floored at 0. The attached-island step reads it.
        Dim LISMapPoints As New AIMatrix(DrawMod.TGame.DC2AIObj)

        ' Holds 1 on sea hexes and 0 elsewhere. It is the base for ShortrangeLISpts and for the
        ' private-port search at the end.
        Dim SeaMap As New AIMatrix(DrawMod.TGame.DC2AIObj)

        For x = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For y = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight

                ' The first loop fills SeaMap. The second test repeats the same sea check through
                ' ai.game, so sea and land hexes take different LIS branches below.
                If DrawMod.TGame.HandyFunctionsObj.IsHexSea(x, y, 0) Then
                    SeaMap.Value(x, y) = 1
                End If

                If ai.game.HandyFunctionsObj.IsHexSea(x, y, 0) Then

                    ' Sea hexes keep their totals in slot 6 of the LIS arrays. Land hexes use
                    ' slots 0 to 5, one per hex side, as the Else branch shows.
                    LISMapTotal.Value(x, y) = DrawMod.TGame.Data.MapObj(0).HexObj(x, y).LIStotalHistory(6)
                    ' Example: 300 current points with a history total of 1000 gives 300 -
                    ' CInt(200) = 100 spare points. A history above five times the points clamps
                    ' the result to 0.
                    LISMapPoints.Value(x, y) = Math.Max(0, DrawMod.TGame.Data.MapObj(0).HexObj(x, y).LISpoints(6) - CInt(DrawMod.TGame.Data.MapObj(0).HexObj(x, y).LIStotalHistory(6) / 5))

                Else
                    ' HexNeighbour directions are 1-based while the LIS side slots are 0-based,
                    ' hence dirIndex + 1 paired with LIStotalHistory(dirIndex).
                    For dirIndex = 0 To 5
                        neighbourHex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, dirIndex + 1)
                        If neighbourHex.onmap AndAlso ai.game.HandyFunctionsObj.IsHexSea(neighbourHex.x, neighbourHex.y, 0) Then
                            ' A coastal land hex inherits the adjacent sea hex's slot-6 total only
                            ' when its own total on that side also beats the current best. A side
                            ' with no recorded history therefore contributes nothing, even next to
                            ' busy sea.
                            If DrawMod.TGame.Data.MapObj(0).HexObj(x, y).LIStotalHistory(dirIndex) > LISMapTotal.Value(x, y) Then
                                If DrawMod.TGame.Data.MapObj(0).HexObj(neighbourHex.x, neighbourHex.y).LIStotalHistory(6) > LISMapTotal.Value(x, y) Then
                                    LISMapTotal.Value(x, y) = DrawMod.TGame.Data.MapObj(0).HexObj(neighbourHex.x, neighbourHex.y).LIStotalHistory(6)
                                End If
                            End If
                            If Math.Max(0, DrawMod.TGame.Data.MapObj(0).HexObj(x, y).LISpoints(dirIndex) - CInt(DrawMod.TGame.Data.MapObj(0).HexObj(x, y).LIStotalHistory(dirIndex) / 5)) > LISMapPoints.Value(x, y) Then
                                ' Same two-sided rule for spare points. Both the land hex's own
                                ' spare points on that side and the sea neighbour's spare points
                                ' must exceed the current best, and the stored value is the
                                ' neighbour's.
                                If Math.Max(0, DrawMod.TGame.Data.MapObj(0).HexObj(neighbourHex.x, neighbourHex.y).LISpoints(6) - CInt(DrawMod.TGame.Data.MapObj(0).HexObj(neighbourHex.x, neighbourHex.y).LIStotalHistory(6) / 5)) > LISMapPoints.Value(x, y) Then
                                    LISMapPoints.Value(x, y) = Math.Max(0, DrawMod.TGame.Data.MapObj(0).HexObj(neighbourHex.x, neighbourHex.y).LISpoints(6) - CInt(DrawMod.TGame.Data.MapObj(0).HexObj(neighbourHex.x, neighbourHex.y).LIStotalHistory(6) / 5))
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' Clone leaves SeaMap untouched. The expanded copy is what gates the export-hex scan and
        ' the private-port scan, both of which only look at own hexes where it is above 0.
        Dim ShortrangeLISpts As AIMatrix = SeaMap.Clone
        ShortrangeLISpts.ExpandValueForAnyRegime(1, -1, False)

        '----------------------------------------------------------------------------------------------------------------------
        'ATTACHED ISLANDS

        Dim TargetZonesWithTran As New SimpleList

        ' iAttach pairs an island (Id) with the island it is attached to (Data1). Only pairs of
        ' two distinct islands, both found in iFriendly and with a target above 0, produce a
        ' transport need.
        Dim attachId As Integer
        Dim attachTarget As Integer
        Dim highestPoints As Integer
        Dim maskMap As AIMatrix

        For slotcounter = 0 To iAttach.Counter
            attachTarget = iAttach.Data1(slotcounter)
            attachId = iAttach.Id(slotcounter)
            If attachTarget > 0 And Not attachTarget = attachId Then
                If iFriendly.FindNr(attachTarget, -1, -1, -1, -1, -1) > -1 And iFriendly.FindNr(attachId, -1, -1, -1, -1, -1) > -1 Then
                    maskMap = New AIMatrix(DrawMod.TGame.DC2AIObj)
                    ' The mask starts at 1 on every hex of the attached island, and the next call
                    ' folds LISMapTotal into it. The scan then takes the largest spare LIS points
                    ' among masked hexes that also have LIS history.
                    maskMap.SetAllValuesToWithMask(1, iMap, attachId)
                    maskMap.AddValueForAnyRegimeWithinMask(LISMapTotal, 149, True)
                    highestPoints = 0
                    For x = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
                        For y = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                            If maskMap.Value(x, y) > 0 And LISMapTotal.Value(x, y) > 0 Then
                                If LISMapPoints.Value(x, y) > highestPoints Then
                                    highestPoints = LISMapPoints.Value(x, y)
                                End If
                            End If
                        Next
                    Next
                    ' When spare points are found, the pair is entered with a negative weight
                    ' equal to those points; when none are found, it gets a flat need of 400. The
                    ' buying loop later acts only on entries whose weight is above 0.
                    If highestPoints > 0 Then
                        TargetZonesWithTran.AddWeight(attachId, -highestPoints, attachTarget, 0, 0, 0, 0, True, True, False)
                    Else
                        TargetZonesWithTran.AddWeight(attachId, 400, attachTarget, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            End If
        Next

        '----------------------------------------------------------------------------------------------------------------------
        'CREATE ISLAND (WITH ISLAND SHQ) LISTS

        Dim TradeHouseCon As New SimpleList
        ' Stays -1 when no island qualifies. In that case the whole hub block below is skipped and
        ' TradeHouseCon receives entries only from units.
        Dim hubIslandId As Integer = -1

        ' Picks the hub island: an island with an SHQ at economic level 4. If several qualify, the
        ' highest-numbered one wins, because the loop keeps overwriting.
        For slotcounter = 1 To highestIslandNr
            If islandSHQNr(slotcounter) > 0 And islandEconomicLevel(slotcounter) = 4 Then
                hubIslandId = slotcounter
            End If
        Next

        Dim hubIslandNr As Integer
        Dim shqUnit As Integer
        Dim shqHistorical As Integer

        If hubIslandId > 0 Then

            For slotcounter = 1 To highestIslandNr
                ' Every other island with an SHQ and an economic level above 0 gets a need running
                ' from the hub to it.
                If islandSHQNr(slotcounter) > 0 And islandEconomicLevel(slotcounter) > 0 And Not slotcounter = hubIslandId Then

                    hubIslandNr = hubIslandId
                    shqUnit = islandSHQNr(slotcounter)

                    If hubIslandNr <> shqUnit Then

                        shqHistorical = data.UnitObj(shqUnit).Historical

                        tempvalue = 0
                        tempvalue2 = 0
                        ' Sums twenty historical variables from each of two ranges (1025101 to
                        ' 1025120 and 1025301 to 1025320) on the historical unit behind this
                        ' island's SHQ.
                        For indexer = 1 To 20
                            tempvalue += data.HistoricalUnitObj(shqHistorical).GiveHisVarValue(1025300 + indexer)
                            tempvalue2 += data.HistoricalUnitObj(shqHistorical).GiveHisVarValue(1025100 + indexer)
                        Next

                        tempvalue3 = tempvalue + tempvalue2

                        ' Tapers the summed demand in bands, each compressing whatever lies above
                        ' its threshold. For example, 500 becomes 100 + 400 x 0.75 = 400, then 200
                        ' + 200 x 0.7 = 340. An input of 1000 passes three bands (775, 602, 531)
                        ' and ends at 531.
                        If tempvalue3 > 100 Then
                            tempvalue3 = 100 + CInt((tempvalue3 - 100) * 0.75)
                        End If
                        If tempvalue3 > 200 Then
                            tempvalue3 = 200 + CInt((tempvalue3 - 200) * 0.7)
                        End If
                        If tempvalue3 > 400 Then
                            tempvalue3 = 400 + CInt((tempvalue3 - 400) * 0.65)
                        End If
                        If tempvalue3 > 800 Then
                            tempvalue3 = 800 + CInt((tempvalue3 - 800) * 0.6)
                        End If
                        If tempvalue3 > 1600 Then
                            tempvalue3 = 1600 + CInt((tempvalue3 - 1600) * 0.5)
                        End If
                        If tempvalue3 > 3200 Then
                            tempvalue3 = 3200 + CInt((tempvalue3 - 3200) * 0.4)
                        End If
                        If tempvalue3 > 6400 Then
                            tempvalue3 = 6400 + CInt((tempvalue3 - 6400) * 0.3)
                        End If
                        If tempvalue3 > 12800 Then
                            tempvalue3 = 12800 + CInt((tempvalue3 - 12800) * 0.2)
                        End If
                        If tempvalue3 > 25600 Then
                            tempvalue3 = 25600 + CInt((tempvalue3 - 25600) * 0.2)
                        End If

                        ' A zero or negative sum adds nothing. The same hub-to-island entry also
                        ' goes into TradeHouseCon, which the port-upgrade phase uses as the
                        ' per-island need.
                        If tempvalue3 > 0 Then
                            TargetZonesWithTran.AddWeight(hubIslandId, tempvalue3, slotcounter, 0, 0, 0, 0, True, True, False)
                            TradeHouseCon.AddWeight(hubIslandId, tempvalue3, slotcounter, 0, 0, 0, 0, True, True, False)
                        End If

                    End If

                End If
            Next

        End If

        'CREATE ISLAND (WITH MILITARY UNITS) LISTS

        Dim IslandPotentialTroopImportNeed(,) As Integer
        ' Both arrays are indexed [source island, target island] from 1 to highestIslandNr,
        ' matching the iMap values of a unit's hex and of its AI naval target.
        Dim IslandTroopsImportUnits(,) As Integer

        ReDim IslandPotentialTroopImportNeed(highestIslandNr, highestIslandNr)
        ReDim IslandTroopsImportUnits(highestIslandNr, highestIslandNr)

        Dim contractFound As Boolean
        Dim pindex As Integer
        Dim tindex As Integer

        ' First pass: for this regime's units with PreDef -1 and an AI naval target, it sums
        ' transport weight and counts units per island pair.
        For slotcounter = 0 To data.UnitCounter
            If data.UnitObj(slotcounter).Regime = data.Turn And data.UnitObj(slotcounter).PreDef = -1 Then
                If data.UnitObj(slotcounter).AINavtargetX > -1 And data.UnitObj(slotcounter).AINavtargetY > -1 Then
                    contractFound = False
                    pindex = iMap.Value(data.UnitObj(slotcounter).X, data.UnitObj(slotcounter).Y)
                    tindex = iMap.Value(data.UnitObj(slotcounter).AINavtargetX, data.UnitObj(slotcounter).AINavtargetY)

                    If tindex > 0 And pindex > 0 Then
                        tempvalue4 = DrawMod.TGame.HandyFunctionsObj.GetUnitWeight(slotcounter, False, False)
                        IslandPotentialTroopImportNeed(pindex, tindex) += tempvalue4
                        IslandTroopsImportUnits(pindex, tindex) += 1
                    End If
                End If
            End If
        Next

        For slotcounter = 1 To highestIslandNr
            For indexer = 1 To highestIslandNr
                If IslandTroopsImportUnits(slotcounter, indexer) > 0 Then
                    ' Turns the sums into the average unit weight per pair. For example, three
                    ' units weighing 30, 60 and 90 give an average of 60. Pairs with no units stay
                    ' 0.
                    IslandPotentialTroopImportNeed(slotcounter, indexer) = CInt(IslandPotentialTroopImportNeed(slotcounter, indexer) / IslandTroopsImportUnits(slotcounter, indexer))
                End If
            Next
        Next

        Dim IslandTroopsImportNeed(,) As Integer
        ReDim IslandTroopsImportNeed(highestIslandNr, highestIslandNr)

        For slotcounter = 0 To DrawMod.TGame.Data.UnitCounter
            If DrawMod.TGame.Data.UnitObj(slotcounter).Regime = DrawMod.TGame.Data.Turn And DrawMod.TGame.Data.UnitObj(slotcounter).PreDef = -1 Then
                If DrawMod.TGame.Data.UnitObj(slotcounter).AINavtargetX > -1 Then

                    tempvalue = iMap.Value(DrawMod.TGame.Data.UnitObj(slotcounter).X, DrawMod.TGame.Data.UnitObj(slotcounter).Y)
                    tempvalue2 = iMap.Value(DrawMod.TGame.Data.UnitObj(slotcounter).AINavtargetX, DrawMod.TGame.Data.UnitObj(slotcounter).AINavtargetY)

                    ' Second pass, for units whose target lies on another island. Each unit's
                    ' weight counts as need only while the pair's running total is below three
                    ' times its average. With an average of 50, at most three units of weight 50
                    ' are added (running totals 50, 100, 150).
                    If tempvalue > 0 And tempvalue2 > 0 And Not tempvalue = tempvalue2 Then

                        tempvalue3 = DrawMod.TGame.HandyFunctionsObj.GetUnitWeight(slotcounter, False, False)
                        If IslandTroopsImportNeed(tempvalue, tempvalue2) < IslandPotentialTroopImportNeed(tempvalue, tempvalue2) * 3 Then

                            IslandTroopsImportNeed(tempvalue, tempvalue2) += tempvalue3
                            ' A target island with no friendly troops counts the unit at a fifth
                            ' of its weight in the need lists. The running total above still grows
                            ' by the full weight.
                            If islandFriendlyTroops(tempvalue2) < 1 Then
                                tempvalue3 = CInt(tempvalue3 / 5)
                            End If
                            ' Unit-driven entries are added with Data2 = 1, while hub and attach
                            ' entries use 0. The same weight goes to TradeHouseCon.
                            TargetZonesWithTran.AddWeight(tempvalue, tempvalue3, tempvalue2, 1, 0, 0, 0, True, True, False)
                            TradeHouseCon.AddWeight(tempvalue, tempvalue3, tempvalue2, 1, 0, 0, 0, True, True, False)
                        End If
                    End If
                End If
            End If
        Next

        '------------------------------------------------------------------------------------------

        ai.AddLog("")
        ai.AddLog("Island Target List items = " & (TargetZonesWithTran.Counter + 1).ToString)
        For slotcounter = 0 To TargetZonesWithTran.Counter
            ai.AddLog("From Island #" & TargetZonesWithTran.Id(slotcounter).ToString & " => Island #" & TargetZonesWithTran.Data1(slotcounter).ToString & ", Weight=" & TargetZonesWithTran.Weight(slotcounter).ToString)
        Next
        ' Filled during the delivery scan with source island, delivered LIS after the end-of-term
        ' scaling, and target island. Read by the amphibious weight check and by the port-upgrade
        ' phase.
        Dim IslandKeyLIServicedWithContract As New SimpleList

        '------------------------------------------------------------------------------------------
        'Cancel currently contracted sea hexes that have become too risky.

        ai.AddLog("")
        ai.AddLog("Contract cancelling")
        ai.AddLog("")

        Dim contractLISCopy As Integer
        Dim RoundsToGo As Integer
        Dim DeleteContract As Boolean
        Dim SourceIslandNumber As Integer
        Dim TargetIslandNumber As Integer
        Dim ContractNeedsKill As Boolean
        Dim targetHexPower As Integer
        Dim FriendlyUnitsPowerPT As Integer
        Dim FriendlyUnitsPowerPTMax As Integer
        Dim eunits As Integer
        Dim munits As Integer
        Dim unitFactor As Single
        Dim sunitFactor As Single
        Dim unitrisk As Single

        ' Walks backwards because rows are removed inside the loop. Walking forward would skip the
        ' row that follows each removal.
        For slotcounter = ai.game.Data.StringListObj(slotContracts).Length To 0 Step -1

            ' Contract row layout used here and in the two later scans: column 1 is the regime id,
            ' 2 the contract kind, 3 and 8 the source x and y, 4 and 9 the target x and y, 6 and 7
            ' the start and end round, and 10 the LIS points.
            tempType = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 1)))
            contractType = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 2)))

            If tempType = RegimeId And contractType = 2 Then

                hexX = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 3)))
                hexX2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 4)))
                hexY = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 8)))
                hexY2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 9)))
                contractLIS = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 10)))
                contractLISCopy = contractLIS
                startRound = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 6)))
                endRound = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 7)))

                ' Contracts in their final round still count here. The delivery scan below
                ' requires the round to be before the end round.
                If data.Round >= startRound And data.Round <= endRound Then

                    RoundsToGo = endRound - data.Round

                    DeleteContract = False

                    ' A contract with either end no longer touching sea is dropped by removing its
                    ' row directly, without the contract-details decision used for risky
                    ' contracts.
                    If Not ai.game.HandyFunctionsObj.IsHexNextToSea(hexX, hexY, 0) Or Not ai.game.HandyFunctionsObj.IsHexNextToSea(hexX2, hexY2, 0) Then

                        'Contract deleted when not next to sea
                        ai.AddLog("!!!!!!!!!! Contract deleted ")
                        ai.game.Data.StringListObj(slotContracts).RemoveRow(slotcounter)
                        DeleteContract = True

                    End If

                    If Not DeleteContract Then
                        If hexX > -1 And hexY > -1 And hexX2 > -1 Then
                            ' Risk is judged only for contracts that run from an own hex into a
                            ' hex held by another owner. Contracts between two own hexes are never
                            ' cancelled here.
                            If ai.game.Data.MapObj(0).HexObj(hexX, hexY).Regime = data.Turn And Not ai.game.Data.MapObj(0).HexObj(hexX2, hexY2).Regime = data.Turn Then

                                SourceIslandNumber = iMap.Value(hexX, hexY)
                                TargetIslandNumber = iMap.Value(hexX2, hexY2)

                                ContractNeedsKill = False

                                ' Total power of all units stacked on the landing hex. It is
                                ' compared below with the power standing on the own departure hex.
                                targetHexPower = 0
                                For indexer = 0 To data.MapObj(0).HexObj(hexX2, hexY2).UnitCounter
                                    targetHexPower += DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(data.MapObj(0).HexObj(hexX2, hexY2).UnitList(indexer), False, True)
                                Next

                                'and compare that with the units present where this contract is from.

                                FriendlyUnitsPowerPT = 0
                                FriendlyUnitsPowerPTMax = 0

                                For indexer = 0 To data.MapObj(0).HexObj(hexX, hexY).UnitCounter
                                    FriendlyUnitsPowerPT += DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(data.MapObj(0).HexObj(hexX, hexY).UnitList(indexer), False, True)
                                    If DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(data.MapObj(0).HexObj(hexX, hexY).UnitList(indexer), False, True) > FriendlyUnitsPowerPTMax Then
                                        FriendlyUnitsPowerPTMax = DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(data.MapObj(0).HexObj(hexX, hexY).UnitList(indexer), False, True)
                                    End If
                                Next

                                ' Half the power of the strongest single unit on the departure
                                ' hex. sunitFactor compares it with the landing hex's total.
                                FriendlyUnitsPowerPTMax = CInt(FriendlyUnitsPowerPTMax * 0.5)

                                eunits = islandEnemyTroops(TargetIslandNumber)
                                munits = islandFriendlyTroops(SourceIslandNumber)

                                ' Math.Max(1, ...) keeps the divisions defined when the other side
                                ' is empty. unitFactor is the island-wide troop ratio, and
                                ' unitrisk is the ratio of total hex power.
                                unitFactor = CSng(munits / Math.Max(1, eunits))
                                sunitFactor = CSng(FriendlyUnitsPowerPTMax / Math.Max(1, targetHexPower))
                                unitrisk = CSng(FriendlyUnitsPowerPT / Math.Max(1, targetHexPower))

                                ' Small contracts cannot carry a high risk ratio: unitrisk is
                                ' capped at 2 below 300 LIS, 3 below 500, 4 below 900 and 5 below
                                ' 1300. Example: a ratio of 6 on a 400 LIS contract becomes 3, so
                                ' only the first cancel rule below can still apply.
                                If unitrisk > 2 And contractLIS < 300 Then
                                    unitrisk = 2
                                End If

                                If unitrisk > 3 And contractLIS < 500 Then
                                    unitrisk = 3
                                End If

                                If unitrisk > 4 And contractLIS < 900 Then
                                    unitrisk = 4
                                End If

                                If unitrisk > 5 And contractLIS < 1300 Then
                                    unitrisk = 5
                                End If

                                ' Four cancel rules, any one of which is enough. Each needs a weak
                                ' lead unit (sunitFactor), a low island troop ratio (compared with
                                ' random bounds in the first three) and a low capped risk ratio. A
                                ' landing hex with zero power is never cancelled.
                                If targetHexPower > 0 Then
                                    If sunitFactor < 0.25 AndAlso unitFactor < DrawMod.RandyNumber.Next(10, 20) AndAlso unitrisk < 5 Then
                                        ContractNeedsKill = True
                                    End If

                                    If sunitFactor < 0.5 AndAlso unitFactor < DrawMod.RandyNumber.Next(6, 13) AndAlso unitrisk < 3 Then
                                        ContractNeedsKill = True
                                    End If

                                    If sunitFactor < 1 AndAlso unitFactor < DrawMod.RandyNumber.Next(3, 9) AndAlso unitrisk < 2 Then
                                        ContractNeedsKill = True
                                    End If

                                    If sunitFactor < 1.5 AndAlso unitFactor < 2 AndAlso unitrisk < 1.5 Then
                                        ContractNeedsKill = True
                                    End If
                                End If

                                If ContractNeedsKill Then

                                    ai.AddLog("*** CANCELLED *** Contract [slot#" & slotcounter.ToString & "] " & hexX.ToString & "," & hexY.ToString & "=>" & hexX2.ToString & "," & hexY2.ToString & " , LIS= " & contractLIS.ToString & " .")

                                    ' The cancellation runs through the naval contract details
                                    ' decision with the row index as CONTRACT and CANCELCONTRACT
                                    ' set to 1. The row itself is removed right after that call.
                                    DrawMod.TGame.EventRelatedObj.IO_AddClear()
                                    DrawMod.TGame.EditObj.UDSClearInput()

                                    DrawMod.TGame.EditObj.UDSAddInput("CONTRACT", slotcounter)
                                    DrawMod.TGame.EditObj.UDSAddInput("CANCELCONTRACT", 1) 'delete
                                    DrawMod.TGame.EventRelatedObj.Hardcoded_Gui_Naval_Contract_Details(0)

                                    ai.game.Data.StringListObj(slotContracts).RemoveRow(slotcounter)

                                    ' Clears all seven LIS point slots (six sides plus slot 6) of
                                    ' the landing hex, so the lost route no longer shows points
                                    ' there.
                                    For indexer = 0 To 6
                                        DrawMod.TGame.Data.MapObj(0).HexObj(hexX2, hexY2).LISpoints(indexer) = 0
                                    Next

                                    DrawMod.TGame.EventRelatedObj.IO_AddClear()

                                End If

                            End If
                        End If
                    End If
                End If
            End If
        Next

        '------------------------------------------------------------------------------------------
        'Subtract the delivery points of existing contracts from the needs.

        ai.AddLog("")

        ' Holds one entry per live contract route, with source x/y in Data1/Data2 and target x/y
        ' in Data3/Data4. The nav-target check compares units against these entries.
        Dim TargetShipStorageList As New SimpleList

        ' For each hex, sums the fourth root, rounded up, of the LIS of each live contract
        ' touching it. A 1000 LIS contract adds ceil(5.62) = 6 to both of its end hexes, and the
        ' buying phase multiplies a port's score by this sum.
        Dim ContractNavtargets As AIMatrix = New AIMatrix(DrawMod.TGame.DC2AIObj)

        Dim roundsLeft As Integer

        ai.AddLog("")
        ' Second backward scan. It again removes rows whose ends lost sea access, and it books
        ' each live contract's delivered points against the needs.
        For slotcounter = ai.game.Data.StringListObj(slotContracts).Length To 0 Step -1

            tempType = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 1)))
            contractType = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 2)))

            If tempType = RegimeId And contractType = 2 Then

                hexX = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 3)))
                hexX2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 4)))
                hexY = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 8)))
                hexY2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 9)))
                contractLIS = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 10)))
                contractLISCopy = contractLIS
                startRound = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 6)))
                endRound = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 7)))

                ' Strictly before the end round, so the rounds left are at least 1 inside this
                ' block.
                If data.Round >= startRound And data.Round < endRound Then

                    If contractLIS > 0 Then ContractNavtargets.Value(hexX, hexY) += CInt(Math.Ceiling(Math.Sqrt(Math.Sqrt(contractLIS))))
                    If contractLIS > 0 Then ContractNavtargets.Value(hexX2, hexY2) += CInt(Math.Ceiling(Math.Sqrt(Math.Sqrt(contractLIS))))

                    roundsLeft = endRound - data.Round

                    ' Contracts near their end count for less. Into a foreign hex, only the last
                    ' two rounds are reduced (x0.75, x0.9). Into an own hex, the cut starts seven
                    ' rounds out: 1000 LIS counts as 333 with 3 rounds left and as 100 with 1
                    ' left.
                    If data.MapObj(0).HexObj(hexX2, hexY2).Regime <> data.Turn Then

                        If roundsLeft <= 0 Then
                            contractLIS = CInt(contractLIS * 0.5)
                        ElseIf roundsLeft <= 1 Then
                            contractLIS = CInt(contractLIS * 0.75)
                        ElseIf roundsLeft <= 2 Then
                            contractLIS = CInt(contractLIS * 0.9)
                        End If

                    ElseIf roundsLeft <= 0 Then
                        contractLIS = CInt(contractLIS / 20)
                    ElseIf roundsLeft <= 1 Then
                        contractLIS = CInt(contractLIS / 10)
                    ElseIf roundsLeft <= 2 Then
                        contractLIS = CInt(contractLIS / 6)
                    ElseIf roundsLeft <= 3 Then
                        contractLIS = CInt(contractLIS / 3)
                    ElseIf roundsLeft <= 4 Then
                        contractLIS = CInt(contractLIS / 2)
                    ElseIf roundsLeft <= 5 Then
                        contractLIS = CInt(contractLIS * 0.66)
                    ElseIf roundsLeft <= 7 Then
                        contractLIS = CInt(contractLIS * 0.75)
                    End If

                    ' Logs both the scaled and the original LIS, together with the island pair and
                    ' the round span.
                    ai.AddLog("-Contract [slot#" & slotcounter.ToString & "] " & hexX.ToString & "," & hexY.ToString & "=>" & hexX2.ToString & "," & hexY2.ToString & "......  " & contractLIS.ToString & " LIS...... (origLis=" & contractLISCopy.ToString & ")  .....     (Island " & iMap.Value(hexX, hexY).ToString & "=>" & iMap.Value(hexX2, hexY2).ToString & ")  ... round " & startRound.ToString & "-" & endRound.ToString)

                    DeleteContract = False

                    If Not ai.game.HandyFunctionsObj.IsHexNextToSea(hexX, hexY, 0) Or Not ai.game.HandyFunctionsObj.IsHexNextToSea(hexX2, hexY2, 0) Then

                        'Contract deleted when not next to sea
                        ai.AddLog("!!!!!!!!!! Contract deleted ")

                        ai.game.Data.StringListObj(slotContracts).RemoveRow(slotcounter)

                        DeleteContract = True

                    End If

                    If Not DeleteContract Then

                        SourceIslandNumber = iMap.Value(hexX, hexY)
                        TargetIslandNumber = iMap.Value(hexX2, hexY2)

                        If SourceIslandNumber > 0 And TargetIslandNumber > 0 Then
                            ' Books the scaled LIS against the source-to-target island pair. Ends
                            ' outside any island (iMap 0) are not booked.
                            IslandKeyLIServicedWithContract.AddWeight(SourceIslandNumber, contractLIS, TargetIslandNumber, 0, 0, 0, 0, False, False, False)
                        End If

                        ' The route id combines all four coordinates, and Data1 to Data4 keep the
                        ' endpoints for the unit check below.
                        TargetShipStorageList.AddWeight(hexX2 * 1000 + hexY2 + hexX * 1000000 + hexY * 1000, 1, hexX, hexY, hexX2, hexY2, 0, True, False, False)

                        If hexX > -1 And hexY > -1 And hexX2 > -1 Then

                            tempvalue = iMap.Value(hexX, hexY)
                            tempvalue2 = iMap.Value(hexX2, hexY2)

                            'Reduce LIS points for the route in both directions.

                            If tempvalue > 0 And tempvalue2 > 0 And contractLIS > 0 Then
                                ' The delivered points lower the need in both directions of the
                                ' island pair, and a need is clamped at 0. Example: a need of 800
                                ' and a contract counting 500 leaves 300.
                                tempvalue3 = TargetZonesWithTran.FindNr(tempvalue, tempvalue2, -1, -1, -1, -1)
                                If tempvalue3 > -1 Then
                                    TargetZonesWithTran.Weight(tempvalue3) -= contractLIS

                                    ai.AddLog("*** Contract [slot#" & slotcounter.ToString & "] " & hexX.ToString & "," & hexY.ToString & "=>" & hexX2.ToString & "," & hexY2.ToString & " reduces LIS need with " & contractLIS.ToString & " to " & TargetZonesWithTran.Weight(tempvalue3).ToString & " points.")

                                    If TargetZonesWithTran.Weight(tempvalue3) <= 0 Then
                                        TargetZonesWithTran.Weight(tempvalue3) = 0
                                    End If
                                End If
                                tempvalue3 = TargetZonesWithTran.FindNr(tempvalue2, tempvalue, -1, -1, -1, -1)
                                If tempvalue3 > -1 Then
                                    TargetZonesWithTran.Weight(tempvalue3) -= contractLIS

                                    ai.AddLog("*** Contract [slot#" & slotcounter.ToString & "] " & hexX.ToString & "," & hexY.ToString & "=>" & hexX2.ToString & "," & hexY2.ToString & " reduces LIS need with " & contractLIS.ToString & " to " & TargetZonesWithTran.Weight(tempvalue3).ToString & " points.")

                                    If TargetZonesWithTran.Weight(tempvalue3) <= 0 Then
                                        TargetZonesWithTran.Weight(tempvalue3) = 0
                                    End If
                                End If
                            End If

                        End If

                    End If

                End If

            End If
        Next

        '----------------------------------------------------------------------------------------------------------------------

        ai.AddLog("")
        ai.AddLog("Units AI NavTargets killed due to NO Contract present to get them there")

        ' Clears the AI naval target of any unit whose departure and target islands are not joined
        ' by a live contract in either direction. Matching is by island, so any contract between
        ' the two islands counts, not just one from the unit's own hex.
        For slotcounter = 0 To data.UnitCounter
            If data.UnitObj(slotcounter).Regime = data.Turn And data.UnitObj(slotcounter).PreDef = -1 Then
                If data.UnitObj(slotcounter).AINavtargetX > -1 And data.UnitObj(slotcounter).AINavtargetY > -1 Then

                    contractFound = False

                    pindex = iMap.Value(data.UnitObj(slotcounter).X, data.UnitObj(slotcounter).Y)

                    For indexer = 0 To TargetShipStorageList.Counter
                        If iMap.Value(TargetShipStorageList.Data1(indexer), TargetShipStorageList.Data2(indexer)) = pindex Then
                            If iMap.Value(data.UnitObj(slotcounter).AINavtargetX, data.UnitObj(slotcounter).AINavtargetY) = iMap.Value(TargetShipStorageList.Data3(indexer), TargetShipStorageList.Data4(indexer)) Then
                                contractFound = True
                            End If
                        End If
                        If iMap.Value(TargetShipStorageList.Data3(indexer), TargetShipStorageList.Data4(indexer)) = pindex Then
                            If iMap.Value(data.UnitObj(slotcounter).AINavtargetX, data.UnitObj(slotcounter).AINavtargetY) = iMap.Value(TargetShipStorageList.Data1(indexer), TargetShipStorageList.Data2(indexer)) Then
                                contractFound = True
                            End If
                        End If
                    Next

                    ' A target hex outside every island is always cleared, even when the loop
                    ' above found a match.
                    If iMap.Value(data.UnitObj(slotcounter).AINavtargetX, data.UnitObj(slotcounter).AINavtargetY) < 1 Then
                        contractFound = False
                    End If

                    If Not contractFound Then
                        'Kill it!
                        data.UnitObj(slotcounter).AINavtargetX = -1
                        ' Both coordinates are reset, so the later loops, which require X and Y
                        ' above -1, no longer see this unit.
                        data.UnitObj(slotcounter).AINavtargetY = -1
                        ai.AddLog("-" & data.UnitObj(slotcounter).Name & " has its AINavTarget killed.")
                    End If

                End If
            End If
        Next

        '----------------------------------------------------------------------------------------------------------------------

        ai.AddLog("")
        ai.AddLog("Units AI NavTargets killed due too much weight for amphibious invasion")

        ' Per target island, the transport need already noted by earlier units in this loop. It is
        ' sized 10 slots above the highest island number.
        Dim ImportNeedReservedForUnit(highestIslandNr + 10) As Integer
        Dim kill As Boolean

        For slotcounter = 0 To data.UnitCounter
            If data.UnitObj(slotcounter).Regime = data.Turn And data.UnitObj(slotcounter).PreDef = -1 Then
                If data.UnitObj(slotcounter).AINavtargetX > -1 And data.UnitObj(slotcounter).AINavtargetY > -1 Then

                    kill = False
                    pindex = iMap.Value(data.UnitObj(slotcounter).X, data.UnitObj(slotcounter).Y)
                    tindex = iMap.Value(data.UnitObj(slotcounter).AINavtargetX, data.UnitObj(slotcounter).AINavtargetY)
                    ' Units are checked only when their target lies on an island; pindex may still
                    ' be 0 for units standing off any island.
                    If tindex > 0 Then
                        If iMap.Value(data.UnitObj(slotcounter).AINavtargetX, data.UnitObj(slotcounter).AINavtargetY) < 1 Then
                            kill = True
                        End If

                        tempvalue5 = 0

                        ' A foreign landing hex, or an own one on an island with port level below
                        ' 90, tolerates a unit only up to a quarter of the LIS contracted for the
                        ' pair. Otherwise it tolerates up to 80 percent, with the excess weighted
                        ' 1.5 times. Example: 1000 LIS contracted and a unit weighing 900 in the
                        ' second case gives (900 - 800) x 1.5 = 150 extra need.
                        If Not data.MapObj(0).HexObj(data.UnitObj(slotcounter).AINavtargetX, data.UnitObj(slotcounter).AINavtargetY).Regime = data.Turn Or islandPortLevel(tindex) < 90 Then
                            tempvalue = IslandKeyLIServicedWithContract.FindWeight(pindex, tindex, -1, -1, -1, -1)
                            tempvalue3 = tempvalue
                            tempvalue4 = DrawMod.TGame.HandyFunctionsObj.GetUnitWeight(slotcounter, False, False)

                            ' In the restricted case, only units no heavier than the pair's
                            ' average unit weight are flagged. Heavier ones pass without a note.
                            If tempvalue4 <= IslandPotentialTroopImportNeed(pindex, tindex) Then
                                If tempvalue4 > tempvalue3 * 0.25 Then
                                    kill = True
                                    tempvalue5 = CInt((tempvalue4 - tempvalue3 * 0.25) * 1)
                                End If
                            End If
                        Else
                            tempvalue = IslandKeyLIServicedWithContract.FindWeight(pindex, tindex, -1, -1, -1, -1)
                            tempvalue3 = tempvalue
                            tempvalue4 = DrawMod.TGame.HandyFunctionsObj.GetUnitWeight(slotcounter, False, False)

                            If tempvalue4 > tempvalue3 * 0.8 Then
                                kill = True
                                tempvalue5 = CInt((tempvalue4 - tempvalue3 * 0.8) * 1.5)
                            End If
                        End If

                        ' Need already noted for the same target island is subtracted, so several
                        ' units heading to one island do not each add the full shortfall. Only a
                        ' positive remainder is added.
                        tempvalue5 -= ImportNeedReservedForUnit(tindex)

                        ' The flag here only logs a note and adds need to TargetZonesWithTran; the
                        ' unit keeps its naval target.
                        If kill And tempvalue5 > 0 Then
                            ai.AddLog("-" & data.UnitObj(slotcounter).Name & " made a note it needs more transport .")

                            ImportNeedReservedForUnit(tindex) += tempvalue5
                            TargetZonesWithTran.AddWeight(pindex, tempvalue5, tindex, 0, 0, 0, 0, True, True, False)
                        End If

                    End If
                End If
            End If
        Next

        '----------------------------------------------------------------------------------------------------------------------

        ai.AddLog("")
        ai.AddLog("[AFTER EXISTING CONTRACT LIS PTS DIMINISHING] Island Target List items = " & (TargetZonesWithTran.Counter + 1).ToString)

        For slotcounter = 0 To TargetZonesWithTran.Counter
            ai.AddLog("From Island #" & TargetZonesWithTran.Id(slotcounter).ToString & " => Island #" & TargetZonesWithTran.Data1(slotcounter).ToString & ", Weight=" & TargetZonesWithTran.Weight(slotcounter).ToString)
        Next

        '----------------------------------------------------------------------------------------------------------------------

        Dim maxWeightPortValue As Integer = CInt(Val(data.StringListObj(slotTradeHouses).GetHighestValue(0, False)) + 100)

        ' Collects the sea zone numbers (AIP) of sea hexes next to own hexes that lie within the
        ' expanded short range of sea. Each zone is counted once per adjacent own hex side.
        Dim PotentialExportHexes As SimpleList = New SimpleList
        For x = 0 To DrawMod.TGame.Data.MapObj(0).MapWidth
            For y = 0 To DrawMod.TGame.Data.MapObj(0).MapHeight
                If ShortrangeLISpts.Value(x, y) > 0 AndAlso data.MapObj(0).HexObj(x, y).Regime = data.Turn Then
                    For indexer = 1 To 6
                        neighbourHex = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, indexer)
                        If neighbourHex.onmap AndAlso ai.game.HandyFunctionsObj.IsHexSea(neighbourHex.x, neighbourHex.y, 0) Then
                            tempvalue = AIP.Value(neighbourHex.x, neighbourHex.y)
                            If tempvalue > 0 Then
                                PotentialExportHexes.AddWeight(tempvalue, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    Next
                End If
            Next
        Next

        Dim TodolistSourceZoneForHexes As SimpleList = New SimpleList()
        For slotcounter = 0 To PotentialExportHexes.Counter
            ' Maps each such sea zone to its trade zone through column 1 of the sea trade zone
            ' list. The resulting set is the trade zones this regime can ship from, and the buying
            ' phase accepts only those.
            tempvalue = CInt(Val(data.StringListObj(slotSeaTradeZones).GetData(0, PotentialExportHexes.Id(slotcounter), 1)))
            If tempvalue > 0 Then
                TodolistSourceZoneForHexes.AddWeight(tempvalue, 1, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next

        ' Filled by the buying phase with (source island, trade zone) pairs whose sea zone lists
        ' no departure port. Emptied per island when a makeshift port is placed, and read by the
        ' free-port loop.
        Dim TodolistTargetZoneForPorts As SimpleList = New SimpleList()

        ' Shared array indexed by trade instance id, sized as the highest id in the traders list
        ' plus 100. The buying phase stores the largest data1 from the base price query for each
        ' instance.
        iTradeHouseShipShortageFactor = New Integer(DrawMod.TGame.Data.StringListObj(slotTraders).GetHighestValue(0, False) + 100) {}

        '------------------------------------------------------------------------------------------

        ai.AddLog("")
        ai.AddLog("Contract buying")
        ai.AddLog("")
        Dim tempslotDC2 As Integer
        With DrawMod.TGame.Data
            tempslotDC2 = .FindLibVar("Zones", "SE_Data")
        End With

        ' Sorted so that higher needs come first. The shortfall bookkeeping at the end of the loop
        ' weights indexes 0, 1 and 2 by falling shares.
        TargetZonesWithTran.ReverseSortHighSpeed(False)

        Dim CrdAvAI As Integer
        CrdAvAI = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2)))
        ' Only half of the regime's credits are offered to contracts. The same halving is redone
        ' after each purchase from the freshly read credit key.
        CrdAvAI = CInt(CrdAvAI / 2)

        Dim collectiveSeaHexes As Integer = 0

        Dim opportunitySlots As SimpleList
        Dim listTargetzones As SimpleList
        Dim zoneId As Integer
        Dim zoneData8 As Integer
        Dim zoneLocationId As Integer
        Dim zoneX As Integer
        Dim zoneY As Integer
        Dim zoneType As Integer
        Dim seaZoneId As Integer
        Dim tradeZoneId As Integer
        Dim shipsValue As Integer
        Dim targetPorts As CoordList
        Dim foundPort As Boolean
        Dim highestValue As Integer
        Dim heldingPower As Integer
        Dim landscapeFactor As Integer
        Dim targetX As Integer
        Dim targetY As Integer
        Dim listPortZones As CoordList
        Dim foundPortMatch As Boolean
        Dim tempX2 As Integer
        Dim tempY2 As Integer
        Dim neighbourIndex As Integer
        Dim portIndex As Integer
        Dim sourcePortIndex As Integer
        Dim unitIndex As Integer
        Dim lastWarRegime As Integer
        Dim bestSlot As Integer
        Dim contractInstance As Integer
        Dim testBasePrice As Coordinate
        Dim testBasePrice2 As Coordinate
        Dim basePrice As Integer
        Dim basePriceY As Integer
        Dim tempSingleValue As Single
        Dim price As Integer
        Dim lisAmount As Integer
        Dim rounds As Integer
        Dim originalPrice As Integer
        Dim multimod As Single

        ' No contracts are bought before round 3. The cancel and delivery scans above still run in
        ' every round.
        If ai.game.Data.Round >= 3 Then 'This is delayed for a bit

            For slotcounter = 0 To TargetZonesWithTran.Counter

                SourceIslandNumber = TargetZonesWithTran.Id(slotcounter)
                TargetIslandNumber = TargetZonesWithTran.Data1(slotcounter)

                ' Opportunities are collected per need entry and discarded after that entry's
                ' single purchase attempt.
                opportunitySlots = New SimpleList

                ' A need is acted on only if its weight is still positive after existing contracts
                ' were subtracted, and only if the source island started at an economic level
                ' above 2.
                If TargetZonesWithTran.Weight(slotcounter) > 0 AndAlso islandStartEconomicLevel(SourceIslandNumber) > 2 Then

                    ' Looks for land zones anchored on the target island. A zone's location, when
                    ' its id resolves, overrides the coordinates stored in columns 10 and 11, and
                    ' a zone with x at -1 is skipped.
                    For indexer = 0 To DrawMod.TGame.Data.StringListObj(slotZones).Length

                        zoneId = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(indexer, 0)))
                        zoneData8 = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(indexer, 8)))
                        zoneLocationId = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(indexer, 6)))
                        zoneX = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(indexer, 10)))
                        zoneY = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(indexer, 11)))
                        If zoneLocationId > 0 Then
                            tempvalue = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(zoneLocationId)
                            If tempvalue > -1 Then
                                zoneX = DrawMod.TGame.Data.LocObj(tempvalue).X
                                zoneY = DrawMod.TGame.Data.LocObj(tempvalue).Y
                            End If
                        End If
                        If zoneX > -1 AndAlso iMap.Value(zoneX, zoneY) = TargetIslandNumber Then

                            ' Neighbouring zone slots of the island zone. Among them, only zones
                            ' with kind 2 in column 1 are taken as sea zones.
                            listTargetzones = DrawMod.TGame.EventRelatedObj.helper_GetZoneNeighbourSlots(zoneId)

                            'For neighbouring sea zones.

                            For neighbourIndex = 0 To listTargetzones.Counter

                                zoneType = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(listTargetzones.Id(neighbourIndex), 1)))

                                If zoneType = 2 Then

                                    seaZoneId = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(listTargetzones.Id(neighbourIndex), 0)))
                                    tradeZoneId = CInt(Val(DrawMod.TGame.Data.StringListObj(slotTraderZones).GetData(0, seaZoneId, 1)))

                                    ' A sea zone qualifies only if its trade zone is one this
                                    ' regime can reach from its own coast, and that trade zone has
                                    ' ships on record.
                                    If TodolistSourceZoneForHexes.FindNr(tradeZoneId, -1, -1, -1, -1, -1) > -1 Then
                                        shipsValue = CInt(Val(DrawMod.TGame.Data.StringListObj(slotTraderShips).GetData2(0, tradeZoneId, 1, "ships", 2)))

                                        If shipsValue > 0 Then

                                            ' The island's own coordinate is passed to the
                                            ' landing-zone query when both values are above 0,
                                            ' otherwise 0,0.
                                            If islandX(TargetIslandNumber) > 0 And islandY(TargetIslandNumber) > 0 Then
                                                targetPorts = DrawMod.TGame.EventRelatedObj.Maritime_Ports_LandingZones_Around_Sea(seaZoneId, islandX(TargetIslandNumber), islandY(TargetIslandNumber))
                                            Else
                                                targetPorts = DrawMod.TGame.EventRelatedObj.Maritime_Ports_LandingZones_Around_Sea(seaZoneId, 0, 0)
                                            End If

                                            foundPort = False
                                            highestValue = 0

                                            ' Each landing hex on the target island is scored as a
                                            ' random base from 51 upward, plus 200 on the island's
                                            ' own coordinate, then multiplied by 100. The hex with
                                            ' the highest score becomes the landing hex.
                                            For portIndex = 0 To targetPorts.counter
                                                If iMap.Value(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y) = TargetIslandNumber Then

                                                    tempvalue = DrawMod.RandyNumber.Next(51, 100)

                                                    If targetPorts.coord(portIndex).x = islandX(TargetIslandNumber) AndAlso targetPorts.coord(portIndex).y = islandY(TargetIslandNumber) Then
                                                        tempvalue += 200
                                                    End If

                                                    tempvalue *= 100

                                                    'Reduce value per enemy units present in the port hex.

                                                    If data.MapObj(0).HexObj(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y).Regime <> data.Turn Then

                                                        ' A foreign hex with units is divided by sqrt(10 x
                                                        ' power), floored at 1. For example, 25000 against
                                                        ' power 40 becomes 25000 / 20 = 1250.
                                                        If data.MapObj(0).HexObj(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y).UnitCounter > -1 Then

                                                            heldingPower = 0
                                                            For unitIndex = 0 To data.MapObj(0).HexObj(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y).UnitCounter
                                                                heldingPower += DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(data.MapObj(0).HexObj(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y).UnitList(unitIndex), False, True)
                                                            Next

                                                            If heldingPower > 0 Then

                                                                heldingPower *= 10

                                                                heldingPower = CInt(Math.Sqrt(heldingPower))

                                                                If heldingPower < 1 Then
                                                                    heldingPower = 1
                                                                End If

                                                                tempvalue = CInt(tempvalue / heldingPower)

                                                            End If

                                                        ElseIf ContractNavtargets.Value(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y) > 0 Then
                                                            ' An empty foreign hex, like an own hex, is
                                                            ' multiplied by its ContractNavtargets sum when that
                                                            ' is above 0, so hexes already served by contracts
                                                            ' are preferred.
                                                            tempvalue *= ContractNavtargets.Value(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y)
                                                        End If

                                                    ElseIf ContractNavtargets.Value(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y) > 0 Then
                                                        tempvalue *= ContractNavtargets.Value(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y)
                                                    End If

                                                    ' A landscape factor f divides the score by (f +
                                                    ' 100) / 100 twice. With f = 50, 25000 becomes 16667
                                                    ' and then 11111.
                                                    landscapeFactor = CInt(Val(DrawMod.TGame.Data.StringListObj(slotLandscapeTypes).GetData(0, DrawMod.TGame.Data.MapObj(0).HexObj(targetPorts.coord(portIndex).x, targetPorts.coord(portIndex).y).LandscapeType, 1)))

                                                    If landscapeFactor > 0 Then
                                                        tempvalue = CInt(tempvalue * 100 / (landscapeFactor + 100))
                                                        tempvalue = CInt(tempvalue * 100 / (landscapeFactor + 100))
                                                    End If

                                                    ' Strict greater-than keeps the first of equal
                                                    ' scores, and a score of 0 never selects a hex.
                                                    If tempvalue > highestValue Then
                                                        highestValue = tempvalue
                                                        foundPort = True
                                                        targetX = targetPorts.coord(portIndex).x
                                                        targetY = targetPorts.coord(portIndex).y
                                                    End If

                                                End If
                                            Next

                                            ' Needs a chosen landing hex that still touches sea
                                            ' and a trade zone above 0 before looking for a
                                            ' departure port.
                                            If targetPorts.counter > -1 And foundPort And tradeZoneId > 0 AndAlso ai.game.HandyFunctionsObj.IsHexNextToSea(targetX, targetY, 0) Then

                                                listPortZones = DrawMod.TGame.EventRelatedObj.Maritime_Ports_GetSourcePortsForTarget(seaZoneId)
                                                If listPortZones.counter > -1 Then
                                                    foundPortMatch = False

                                                    ' Any departure port on the source island will do.
                                                    ' When several match, the last one in the list is
                                                    ' kept.
                                                    For sourcePortIndex = 0 To listPortZones.counter
                                                        If iMap.Value(listPortZones.coord(sourcePortIndex).x, listPortZones.coord(sourcePortIndex).y) = SourceIslandNumber Then
                                                            foundPortMatch = True
                                                            tempX2 = listPortZones.coord(sourcePortIndex).x
                                                            tempY2 = listPortZones.coord(sourcePortIndex).y
                                                        End If
                                                    Next

                                                    If foundPortMatch Then

                                                        ' Opportunity value is 1000 x sqrt(ships), scaled by
                                                        ' 10 / distance, with distances under 10 counted as
                                                        ' 10. For example, 16 ships at distance 20 give 4000
                                                        ' x 10 / 20 = 2000, and an own landing hex doubles
                                                        ' that.
                                                        tempvalue = CInt(1000 * Math.Sqrt(shipsValue))

                                                        tempvalue = CInt(tempvalue * 10 / Math.Max(10, DrawMod.TGame.HandyFunctionsObj.Distance(tempX2, tempY2, 0, targetX, targetY, 0, 9999)))

                                                        tempvalue2 = DrawMod.TGame.Data.MapObj(0).HexObj(targetX, targetY).Regime

                                                        ' An unowned landing hex (regime -1) adds no
                                                        ' opportunity at all.
                                                        If tempvalue2 > -1 Then

                                                            If tempvalue2 = data.Turn Then
                                                                tempvalue *= 2
                                                            Else
                                                                ' For a foreign owner whose column 1 in the regime
                                                                ' list is 3 or less, the value drops to a sixth when
                                                                ' RegimeRel is 1, or when neither its dipClear key
                                                                ' nor that column equals 1. The filter after the
                                                                ' sort repeats this test and removes such slots.
                                                                tempvalue3 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(tempvalue2).id, 1)))
                                                                If tempvalue3 <= 3 Then
                                                                    tempvalue4 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(tempvalue2).id, 2, "dipClear", 3)))
                                                                    tempvalue5 = 0
                                                                    If data.RegimeObj(data.Turn).RegimeRel(tempvalue2) = 1 Then
                                                                        tempvalue5 = 1
                                                                    Else
                                                                        If tempvalue4 = 1 Or tempvalue3 = 1 Then
                                                                        Else
                                                                            tempvalue5 = 1
                                                                        End If
                                                                    End If
                                                                    If tempvalue5 = 1 Then
                                                                        tempvalue = CInt(tempvalue / 6)
                                                                    End If
                                                                End If
                                                            End If

                                                            ' Stores the zone index, the value, departure x/y,
                                                            ' landing x/y and the trade zone id (Data5), which
                                                            ' becomes the contract's trade instance.
                                                            opportunitySlots.Add(indexer, tempvalue, tempX2, tempY2, targetX, targetY, tradeZoneId, False, False)
                                                        End If

                                                    End If

                                                Else

                                                    ' Reached when the sea zone lists no departure ports
                                                    ' at all. The source island and trade zone are
                                                    ' queued for a free makeshift port later in this
                                                    ' call.
                                                    TodolistTargetZoneForPorts.AddWeight(SourceIslandNumber, 1, tradeZoneId, 0, 0, 0, 0, True, True, False)

                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                End If

                opportunitySlots.ReverseSortHighSpeed(False)

                lastWarRegime = -1
                ' Walks backwards because RemoveNr shifts the later slots.
                For indexer = opportunitySlots.Counter To 0 Step -1
                    hexX2 = opportunitySlots.Data3(indexer)
                    hexY2 = opportunitySlots.Data4(indexer)

                    tempvalue = DrawMod.TGame.Data.MapObj(0).HexObj(hexX2, hexY2).Regime

                    ' Repeats the diplomatic test from the scoring step. A landing hex that fails
                    ' it is dropped and its owner added to iWar with Data1 0. An own landing hex
                    ' skips the test.
                    If data.Turn <> tempvalue Then
                        tempvalue2 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(tempvalue).id, 1)))
                        If tempvalue2 <= 3 Then
                            tempvalue3 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(tempvalue).id, 2, "dipClear", 3)))
                            tempvalue4 = 0
                            If data.RegimeObj(data.Turn).RegimeRel(tempvalue) = 1 Then
                                tempvalue4 = 1
                            Else
                                If tempvalue3 = 1 Or tempvalue2 = 1 Then
                                Else
                                    tempvalue4 = 1
                                End If
                            End If
                            If tempvalue4 = 1 Then
                                ai.AddLog("")
                                ai.AddLog("*** REMOVED PZL " & hexX2.ToString & "," & hexY2.ToString & " ... added " & data.RegimeObj(tempvalue).Name & " to iWar list.")
                                ai.AddLog("")
                                iWar.AddWeight(data.RegimeObj(tempvalue).id, 1, 0, 0, 0, 0, 0, True, False, False)
                                lastWarRegime = data.RegimeObj(tempvalue).id
                                opportunitySlots.RemoveNr(indexer)
                            End If
                        End If
                    End If
                Next

                ' When the filter left nothing, the iWar entry of the last regime that caused a
                ' removal gets Data1 = 1. lastWarRegime stays -1 when nothing was removed for this
                ' need.
                If opportunitySlots.Counter = -1 Then
                    tempvalue4 = iWar.FindNr(lastWarRegime, -1, -1, -1, -1, -1)
                    If tempvalue4 > -1 Then
                        iWar.Data1(tempvalue4) = 1
                    End If
                End If

                If opportunitySlots.Counter > -1 Then

                    opportunitySlots.ReverseSortHighSpeed(False)

                    ' After the second sort, slot 0 is taken as the chosen opportunity, so only
                    ' one contract is attempted per need entry.
                    bestSlot = 0
                    contractInstance = opportunitySlots.Data5(bestSlot)

                    ' A base price query with 0 LIS. Its x gives the base price, data1 feeds the
                    ' ship shortage factor, and data2 bounds the LIS amount further down.
                    testBasePrice = DrawMod.TGame.EventRelatedObj.Maritime_Ports_BasePrice(contractInstance, opportunitySlots.Data1(bestSlot), opportunitySlots.Data2(bestSlot), opportunitySlots.Data3(bestSlot), opportunitySlots.Data4(bestSlot), 0)

                    If testBasePrice.data1 > iTradeHouseShipShortageFactor(contractInstance) Then
                        iTradeHouseShipShortageFactor(contractInstance) = testBasePrice.data1
                    End If

                    basePrice = testBasePrice.x
                    basePriceY = testBasePrice.y

                    ' The base price is scaled by the port and liquidity price modifiers of the
                    ' trade instance before the LIS amount is applied.
                    tempSingleValue = DrawMod.TGame.EventRelatedObj.Maritime_Ports_PriceMod(contractInstance, -1, False) * DrawMod.TGame.EventRelatedObj.Martime_Liquidity_PriceMod(contractInstance)

                    basePrice = CInt(basePrice * tempSingleValue)

                    ' The ordered LIS is the remaining need plus 150, clamped to 200..32000, and
                    ' the price grows with its square root. For example, 2000 LIS at base price
                    ' 100 costs sqrt(2000 / 500) x 100 = 200.
                    lisAmount = Math.Min(32000, Math.Max(200, TargetZonesWithTran.Weight(slotcounter) + 150))
                    rounds = 15

                    price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)

                    ' A foreign landing hex orders four times (need + 50). A need of 1950 gives
                    ' 2000 x 4 = 8000 LIS at a price of sqrt(16) x 100 = 400, before the halving
                    ' further down.
                    If data.MapObj(0).HexObj(opportunitySlots.Data3(bestSlot), opportunitySlots.Data4(bestSlot)).Regime <> data.Turn Then
                        lisAmount = Math.Min(32000, Math.Max(200, TargetZonesWithTran.Weight(slotcounter) + 50))
                        lisAmount *= 4
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    End If

                    ' Difficulty lowers the price (x0.75, x0.66, x0.5, x0.33) and sets the term:
                    ' 10 rounds at diff 0, 20 at diff 30 and above, and the 15 set above
                    ' otherwise.
                    If diff = 0 Then
                        price = CInt(price * 0.75)
                        If rounds > 10 Then
                            rounds = 10
                        End If
                    ElseIf diff = 10 Then
                        price = CInt(price * 0.66)
                        If rounds > 15 Then
                            rounds = 13
                        End If
                    ElseIf diff = 20 Then
                        price = CInt(price * 0.5)
                    ElseIf diff >= 30 Then
                        price = CInt(price * 0.33)
                        rounds = 20
                    End If

                    ' The LIS order is capped by data2 from the base price query, from 500 when
                    ' data2 is below -2000 up to a general cap of 8000. Each cap recomputes the
                    ' price from basePrice with sqrt(LIS / 500), so a capped price no longer
                    ' carries the difficulty multiplier.
                    If testBasePrice.data2 < -2000 And lisAmount > 500 Then
                        lisAmount = 500
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    ElseIf testBasePrice.data2 < -1000 And lisAmount > 1000 Then
                        lisAmount = 1000
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    ElseIf testBasePrice.data2 < -500 And lisAmount > 1500 Then
                        lisAmount = 1500
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    ElseIf testBasePrice.data2 < 0 And lisAmount > 2000 Then
                        lisAmount = 2000
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    ElseIf testBasePrice.data2 < 500 And lisAmount > 2500 Then
                        lisAmount = 2500
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    ElseIf testBasePrice.data2 < 1000 And lisAmount > 3000 Then
                        lisAmount = 3000
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    ElseIf testBasePrice.data2 < 2000 And lisAmount > 4000 Then
                        lisAmount = 4000
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    ElseIf testBasePrice.data2 < 4000 And lisAmount > 6000 Then
                        lisAmount = 6000
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    ElseIf lisAmount > 8000 Then
                        lisAmount = 8000
                        price = CInt(Math.Sqrt(lisAmount / 500) * basePrice)
                    End If

                    ' A foreign landing hex halves the price and sets the term to half plus 1. For
                    ' example, 15 rounds become CInt(7.5) + 1 = 9, because CInt rounds halves to
                    ' even.
                    If data.MapObj(0).HexObj(opportunitySlots.Data3(bestSlot), opportunitySlots.Data4(bestSlot)).Regime <> data.Turn Then
                        rounds = CInt(rounds / 2) + 1
                        price = CInt(price / 2)
                    End If

                    'Use part of the navy auxiliary credits when the price is far beyond what is available.
                    If CrdAvAI * 4 < price Then
                        ' Taken only when the price exceeds four times the offered budget. Half of
                        ' the navy auxiliary credits above 500 move into both the credit key and
                        ' the local budget; for example, 1500 auxiliary credits move 500 and leave
                        ' 1000.
                        tempvalue = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "navyauxcredits", 2)))
                        tempvalue3 = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2)))
                        tempvalue2 = CInt((tempvalue - 500) * 0.5)
                        If 0 > tempvalue2 Then
                            tempvalue2 = 0
                        End If
                        If tempvalue2 > 0 Then
                            CrdAvAI += tempvalue2
                            tempvalue -= tempvalue2
                            tempvalue3 += tempvalue2
                            data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "navyauxcredits", 2, tempvalue, False)
                            data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, tempvalue3, False)
                        End If
                    End If

                    ' Saved before any shortfall scaling. This is the amount counted into
                    ' iContractCreditsMissing when the purchase fails.
                    originalPrice = price

                    ' When the price is over budget, the term is shortened in proportion and the
                    ' price set just under the budget. With budget 300, price 600 and 15 rounds,
                    ' that gives CInt(7.5) + 1 = 9 rounds at price 299. Fewer than 9 rounds (4 for
                    ' a foreign hex) or under 100 LIS sets the price to 9998887, which then fails
                    ' the purchase test.
                    If CrdAvAI < price Then
                        rounds = CInt(CrdAvAI / price * rounds) + 1
                        price = Math.Max(1, CrdAvAI - 1)
                        If data.MapObj(0).HexObj(opportunitySlots.Data3(bestSlot), opportunitySlots.Data4(bestSlot)).Regime <> data.Turn Then
                            If rounds < 4 Or lisAmount < 100 Then
                                price = 9998887
                                lisAmount = 0
                            End If
                        ElseIf rounds < 9 Or lisAmount < 100 Then
                            price = 9998887
                            lisAmount = 0
                        End If
                    End If

                    ' The LIS must also exceed data2. The base price is queried again with the
                    ' actual LIS amount, and its ratio to the 0 LIS price, clamped to 100,
                    ' multiplies the price, which is then capped at 250000. A ratio of 1 or less
                    ' leaves the price as it is.
                    If lisAmount > 0 And price < CrdAvAI And price > 0 And price < 999555 AndAlso lisAmount > testBasePrice.data2 Then

                        testBasePrice2 = DrawMod.TGame.EventRelatedObj.Maritime_Ports_BasePrice(contractInstance, opportunitySlots.Data1(bestSlot), opportunitySlots.Data2(bestSlot), opportunitySlots.Data3(bestSlot), opportunitySlots.Data4(bestSlot), lisAmount)
                        If testBasePrice.x > 0 Then
                            multimod = CSng(testBasePrice2.x / testBasePrice.x)
                            If multimod > 1 Then
                                If multimod > 100 Then
                                    multimod = 100
                                End If
                                price = CInt(price * multimod)
                                If price > 250000 Then
                                    price = 250000
                                End If
                            End If
                        End If
                    End If

                    ' Purchase test: the 9998887 sentinel, any price at or above the budget, and a
                    ' zero LIS amount all fail it.
                    If lisAmount > 0 And price < CrdAvAI And price > 0 And price < 999555 Then
                        ai.AddLog("CrdAv=" & CrdAvAI.ToString & ". Bought [" & opportunitySlots.Data1(bestSlot).ToString & "," & opportunitySlots.Data2(bestSlot).ToString & "=>" & opportunitySlots.Data3(bestSlot).ToString & "," & opportunitySlots.Data4(bestSlot).ToString & "] rounds=" & rounds.ToString & ", LIS=" & lisAmount.ToString & ", Price=" & price.ToString & ".")

                        ' After logging, the bought term is stretched by difficulty: unchanged at
                        ' diff 0, x1.1 + 1 at diff 10, and x1.2 + 2 otherwise. So 15 rounds become
                        ' 20 at diff 20.
                        If diff = 0 Then
                            rounds = CInt(rounds * 1)
                            rounds += 0
                        ElseIf diff = 10 Then
                            rounds = CInt(rounds * 1.1)
                            rounds += 1
                        Else
                            rounds = CInt(rounds * 1.2)
                            rounds += 2
                        End If

                        ' The purchase goes through the maritime contract decision, fed as UDS
                        ' input keys: step 4, one landing hex (TRANSPORT) and one departure hex
                        ' (FROM). IO_AddClear brackets the call.
                        DrawMod.TGame.EventRelatedObj.IO_AddClear()
                        DrawMod.TGame.EditObj.UDSClearInput()
                        DrawMod.TGame.EditObj.UDSAddInput("CONTRACT", 1)
                        DrawMod.TGame.EditObj.UDSAddInput("CONTRACT_PRICE1", price)
                        DrawMod.TGame.EditObj.UDSAddInput("CONTRACT_ROUNDS1", rounds)
                        DrawMod.TGame.EditObj.UDSAddInput("CONTRACT_LIS1", lisAmount)
                        DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", contractInstance)
                        DrawMod.TGame.EditObj.UDSAddInput("STEP", 4)
                        DrawMod.TGame.EditObj.UDSAddInput("TRANSPORT", 1)
                        DrawMod.TGame.EditObj.UDSAddInput("TRANSPORTX1", opportunitySlots.Data3(bestSlot))
                        DrawMod.TGame.EditObj.UDSAddInput("TRANSPORTY1", opportunitySlots.Data4(bestSlot))
                        DrawMod.TGame.EditObj.UDSAddInput("FROM", 1)
                        DrawMod.TGame.EditObj.UDSAddInput("FROMX1", opportunitySlots.Data1(bestSlot))
                        DrawMod.TGame.EditObj.UDSAddInput("FROMY1", opportunitySlots.Data2(bestSlot))
                        DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_TradeContractMaritime(0)
                        DrawMod.TGame.EventRelatedObj.IO_AddClear()

                        CrdAvAI -= price
                        ' The budget is read again from the credit key after the decision and
                        ' halved, so the next need sees whatever the decision actually charged.
                        CrdAvAI = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2)))
                        CrdAvAI = CInt(CrdAvAI / 2)
                    Else
                        ai.AddLog("CrdAv=" & CrdAvAI.ToString & ". Did not have the Credits for [" & opportunitySlots.Data1(bestSlot).ToString & "," & opportunitySlots.Data2(bestSlot).ToString & "=>" & opportunitySlots.Data3(bestSlot).ToString & "," & opportunitySlots.Data4(bestSlot).ToString & "] rounds=" & rounds.ToString & ", LIS=" & lisAmount.ToString & ", Price=" & price.ToString & ".")

                        ' Only the first three entries of the sorted need list add to the
                        ' shortfall, at the full price, a third and a seventh respectively.
                        If slotcounter = 0 Then
                            iContractCreditsMissing += originalPrice
                        ElseIf slotcounter = 1 Then
                            iContractCreditsMissing += CInt(originalPrice / 3)
                        ElseIf slotcounter = 2 Then
                            iContractCreditsMissing += CInt(originalPrice / 7)
                        End If
                    End If
                End If

            Next

        End If

        ai.AddLog(" ")

        '----------------------------------------------------------------------------------------------------------------------
        'ADD NAVAL PORTS ETC.

        Dim foreignUnitsMap As AIMatrix = New AIMatrix(ai)
        ' Together with foreignUnitsMap, starts at 1 on land hexes holding units, split by whether
        ' the hex is own.
        Dim ownUnitsMap As AIMatrix = New AIMatrix(ai)

        For x = 0 To AtsMapWidth
            For y = 0 To AtsMapHeight
                If Not ai.game.HandyFunctionsObj.IsHexSea(x, y, 0) And Not data.MapObj(0).HexObj(x, y).Regime = data.Turn Then
                    If ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                        foreignUnitsMap.Value(x, y) = 1
                    End If
                End If
                If Not ai.game.HandyFunctionsObj.IsHexSea(x, y, 0) And data.MapObj(0).HexObj(x, y).Regime = data.Turn Then
                    If ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                        ownUnitsMap.Value(x, y) = 1
                    End If
                End If
            Next
        Next

        ' Both maps are expanded with the same settings and their 0 cells set to 99. The port
        ' checks then read ownUnitsMap below 3, foreignUnitsMap above 5, and foreignUnitsMap above
        ' 2.
        foreignUnitsMap.ExpandAndAddValueForAnyRegime(19, True, 9999, False)
        foreignUnitsMap.SetValueXToValueY(0, 99)

        ownUnitsMap.ExpandAndAddValueForAnyRegime(19, True, 9999, False)
        ownUnitsMap.SetValueXToValueY(0, 99)

        Dim ImportNodes As SimpleList = New SimpleList()
        ' Forward scan, since no rows are removed. Both ends of each own kind-2 contract above 50
        ' LIS become port nodes, keyed x * 1000 + y, with the contract's LIS as weight.
        For slotcounter = 0 To ai.game.Data.StringListObj(slotContracts).Length

            tempType = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 1)))
            contractType = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 2)))

            If tempType = RegimeId And contractType = 2 Then

                hexX = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 3)))
                hexX2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 4)))
                hexY = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 8)))
                hexY2 = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 9)))
                contractLIS = CInt(Val(ai.game.Data.StringListObj(slotContracts).Data(slotcounter, 10)))

                If hexX > -1 And hexY > -1 And hexX2 > -1 And contractLIS > 50 Then

                    tempid = hexX * 1000 + hexY
                    ImportNodes.AddWeight(tempid, contractLIS, hexX, hexY, 0, 0, 0, True, False, False)

                    targetNodeKey = hexX2 * 1000 + hexY2
                    ImportNodes.AddWeight(targetNodeKey, contractLIS, hexX2, hexY2, 0, 0, 0, True, False, False)

                End If

            End If
        Next

        ImportNodes.ReverseSortHighSpeed(False)
        ' The full credits are used here, not the halved budget of the buying phase.
        CrdAvAI = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2)))

        ai.AddLog("Port Check: (CrdAv:" & CrdAvAI.ToString & ")")
        For slotcounter = 0 To ImportNodes.Counter
            hexX = ImportNodes.Data1(slotcounter)
            hexY = ImportNodes.Data2(slotcounter)
            ai.AddLog(ai.game.EventRelatedObj.CheckHexName(hexX, hexY, hexX, hexY) & " (" & hexX.ToString & "," & hexY.ToString & ") MTH LIS points: " & ImportNodes.Weight(slotcounter).ToString)
        Next

        Dim DontAdd As Boolean
        Dim seaPortLevel As Integer
        Dim PrivateSeaPortLevel As Integer

        For slotcounter = 0 To ImportNodes.Counter

            hexX = ImportNodes.Data1(slotcounter)
            hexY = ImportNodes.Data2(slotcounter)

            ' Only own hexes are considered. Assets on the hex are matched by columns 3 and 4 (x,
            ' y) and read by column 1 (type): 581 blocks placement, while 571 to 579 and 591 to
            ' 599 give levels tempType - 570 and tempType - 590.
            If data.MapObj(0).HexObj(hexX, hexY).Regime = data.Turn Then

                DontAdd = False
                seaPortLevel = 0
                PrivateSeaPortLevel = 0

                For indexer = 0 To data.StringListObj(slotAssets).Length
                    If CInt(Val(data.StringListObj(slotAssets).Data(indexer, 3))) = hexX Then
                        If CInt(Val(data.StringListObj(slotAssets).Data(indexer, 4))) = hexY Then
                            tempType = CInt(Val(data.StringListObj(slotAssets).Data(indexer, 1)))
                            If tempType = 581 Then
                                DontAdd = True
                            End If
                            If tempType >= 591 And tempType <= 599 Then
                                PrivateSeaPortLevel = tempType - 590
                            End If
                            If tempType >= 571 And tempType <= 579 Then
                                seaPortLevel = tempType - 570
                            End If
                        End If
                    End If
                Next

                If seaPortLevel = 0 And PrivateSeaPortLevel = 0 And Not DontAdd Then
                    ' A makeshift port costs 200 from the local budget. It is placed only where
                    ' the own-unit value is below 3 and either the foreign-unit value is above 5
                    ' or units stand on the hex.
                    If ownUnitsMap.Value(hexX, hexY) < 3 And CrdAvAI >= 200 And (foreignUnitsMap.Value(hexX, hexY) > 5 Or ai.game.Data.MapObj(0).HexObj(hexX, hexY).UnitCounter > -1) Then

                        ai.AddLog("* Island #" & iMap.Value(hexX, hexY).ToString & ", Hex " & hexX.ToString & "," & hexY.ToString & ": No port at all => Placing Makeshift Port")
                        ' Drops the queued free-port entries for this island, so the next loop
                        ' does not place a second port there.
                        TodolistTargetZoneForPorts.Remove(iMap.Value(hexX, hexY))
                        DrawMod.TGame.EventRelatedObj.IO_AddClear()
                        DrawMod.TGame.EditObj.UDSClearInput()
                        DrawMod.TGame.EditObj.UDSAddInput("PORT", 1)
                        DrawMod.TGame.EditObj.UDSAddInput("PORTX1", hexX)
                        DrawMod.TGame.EditObj.UDSAddInput("PORTY1", hexY)
                        DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_TradeContractMaritime(0)
                        DrawMod.TGame.EventRelatedObj.IO_AddClear()
                        ' Only the local budget is reduced; what the decision itself charges is
                        ' not read back in this loop.
                        CrdAvAI -= 200

                    Else
                        ai.AddLog("* Island #" & iMap.Value(hexX, hexY).ToString & ", Hex " & hexX.ToString & "," & hexY.ToString & ": No port at all => Not enough Credits to order it with MTH")
                    End If
                End If
            End If

        Next

        Dim foundneighbourTrader As Boolean

        ' Places free makeshift ports for the queued (island, trade zone) pairs whose sea had no
        ' departure port. Credits are read again for each pair, and a pair is skipped when they
        ' are 100 or less.
        For slotcounter = 0 To TodolistTargetZoneForPorts.Counter

            CrdAvAI = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2)))

            If CrdAvAI > 100 Then

                tempvalue = TodolistTargetZoneForPorts.Id(slotcounter)
                tempvalue2 = TodolistTargetZoneForPorts.Data1(slotcounter)

                ' ImportNodes is reused as a fresh candidate list for each queued pair.
                ImportNodes = New SimpleList()

                For x = 0 To AtsMapWidth
                    For y = 0 To AtsMapHeight
                        If iMap.Value(x, y) = tempvalue Then

                            foundneighbourTrader = False

                            ' A hex on the island qualifies when one of its sea neighbours belongs
                            ' to the queued trade zone.
                            For dirIndex = 1 To 6
                                neighbourHex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, dirIndex)
                                If neighbourHex.onmap AndAlso DrawMod.TGame.HandyFunctionsObj.IsHexSea(neighbourHex.x, neighbourHex.y, 0) Then
                                    tempvalue3 = AIP.Value(neighbourHex.x, neighbourHex.y)
                                    If tempvalue3 > 0 Then
                                        tempvalue4 = CInt(Val(DrawMod.TGame.Data.StringListObj(slotTraderZones).GetData(0, tempvalue3, 1)))
                                        If tempvalue4 = tempvalue2 Then
                                            foundneighbourTrader = True
                                        End If
                                    End If
                                End If
                            Next

                            If foundneighbourTrader Then
                                ' The score is random from 1, plus 1000 for a hex with a location
                                ' and 300 for a road, so a location always outranks roads and
                                ' chance.
                                tempvalue5 = DrawMod.RandyNumber.Next(1, 50)
                                If DrawMod.TGame.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                                    tempvalue5 += 1000
                                End If
                                If DrawMod.TGame.HandyFunctionsObj.HasHexRoad(x, y, 0) Then
                                    tempvalue5 += 300
                                End If

                                'Only add those hexes that do not already have a makeshift port there.
                                If DrawMod.TGame.Data.StringListObj(slotAssets).FindRow3(3, x, 4, y, 1, 581) < 0 Then
                                    ' Keyed x * 5000 + y. Hexes already carrying a 581 asset are
                                    ' left out.
                                    ImportNodes.Add(x * 5000 + y, tempvalue5, x, y, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    Next
                Next

                If ImportNodes.Counter > -1 Then
                    ImportNodes.ReverseSortHighSpeed(False)
                    hexX = ImportNodes.Data1(0)
                    hexY = ImportNodes.Data2(0)
                    ' Credits are read before the decision and written back after it, so whatever
                    ' the decision charges is restored and the port costs nothing.
                    CrdAvAI = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2)))

                    ai.AddLog("* Source Island #" & iMap.Value(hexX, hexY).ToString & " - TradeHouseConnect " & tempvalue2.ToString & ", Hex " & hexX.ToString & "," & hexY.ToString & ": No port at all => Placing Makeshift Port for FREE")

                    DrawMod.TGame.EventRelatedObj.IO_AddClear()
                    DrawMod.TGame.EditObj.UDSClearInput()
                    DrawMod.TGame.EditObj.UDSAddInput("PORT", 1)
                    DrawMod.TGame.EditObj.UDSAddInput("PORTX1", hexX)
                    DrawMod.TGame.EditObj.UDSAddInput("PORTY1", hexY)
                    DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_TradeContractMaritime(0)
                    DrawMod.TGame.EventRelatedObj.IO_AddClear()

                    DrawMod.TGame.Data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, CrdAvAI, False)

                End If

            End If

        Next

        '--------------------------------------------------------------
        'Port Upgrades

        ai.AddLog("")
        ai.AddLog("Port Upgrades?")

        ' ImportUPL holds the total contracted LIS per island, counting both ends of every
        ' serviced pair.
        Dim ImportUPL As SimpleList = New SimpleList
        Dim ImportDONEL As SimpleList = New SimpleList
        For slotcounter = 0 To IslandKeyLIServicedWithContract.Counter
            ImportUPL.AddWeight(IslandKeyLIServicedWithContract.Id(slotcounter), IslandKeyLIServicedWithContract.Weight(slotcounter), 0, 0, 0, 0, 0, True, False, False)
            ImportUPL.AddWeight(IslandKeyLIServicedWithContract.Data1(slotcounter), IslandKeyLIServicedWithContract.Weight(slotcounter), 0, 0, 0, 0, 0, True, False, False)
        Next
        ' ImportDONEL holds, per island, the hub connection weight for TradeHouseCon pairs that
        ' have booked LIS in either direction. Islands without such a connection are not weighed
        ' for port changes.
        For slotcounter = 0 To TradeHouseCon.Counter
            If IslandKeyLIServicedWithContract.FindWeight(TradeHouseCon.Id(slotcounter), TradeHouseCon.Data1(slotcounter), -1, -1, -1, -1) > 0 Or IslandKeyLIServicedWithContract.FindWeight(TradeHouseCon.Data1(slotcounter), TradeHouseCon.Id(slotcounter), -1, -1, -1, -1) > 0 Then
                ImportDONEL.AddWeight(TradeHouseCon.Id(slotcounter), TradeHouseCon.Weight(slotcounter), 0, 0, 0, 0, 0, True, False, False)
                ImportDONEL.AddWeight(TradeHouseCon.Data1(slotcounter), TradeHouseCon.Weight(slotcounter), 0, 0, 0, 0, 0, True, False, False)
            End If
        Next

        Dim PortUpgrades As SimpleList = New SimpleList
        Dim PortDowngrades As SimpleList = New SimpleList
        Dim obsoletePortZones As SimpleList = New SimpleList

        Dim islandId As Integer
        Dim needed As Integer
        Dim contracted As Integer
        Dim portPointsSlot As Integer

        ' Decays column 6 of each listed island's port asset row, matched by id in column 9. A
        ' positive value v becomes (v - 100) x 0.8; for example, 600 becomes 400.
        For slotcounter = 0 To ImportDONEL.Counter
            islandId = ImportDONEL.Id(slotcounter)
            If islandX(islandId) > -1 And islandY(islandId) > -1 Then
                If islandrealPortAssetId(islandId) > 0 Then

                    tempslot = CInt(Val(data.StringListObj(slotAssets).GetData(9, islandrealPortAssetId(islandId), 6)))

                    If tempslot > 0 Then
                        tempslot -= 100
                        tempslot = CInt(tempslot * 0.8)
                        data.StringListObj(slotAssets).SetData(9, islandrealPortAssetId(islandId), 6, tempslot, False)
                    End If

                End If
            End If
        Next

        For slotcounter = 0 To ImportDONEL.Counter
            islandId = ImportDONEL.Id(slotcounter)
            needed = ImportDONEL.Weight(slotcounter)
            If islandId > 0 And needed > 0 Then

                contracted = ImportUPL.FindWeight(islandId, -1, -1, -1, -1, -1)

                ai.AddLog("Island #" & islandId.ToString & ",  Needed: " & needed.ToString & ", Contracted: " & contracted.ToString)

                ' Port size is weighed only for islands whose contracted LIS exceeds their
                ' connection need.
                If contracted > needed Then
                    If islandX(islandId) > -1 And islandY(islandId) > -1 Then
                        tempvalue = 0
                        ' Port capacity is the largest of three values: the LIS history summed
                        ' over the port hex's sea-facing sides, a fifth of the hex's portPoints
                        ' library value, and the portPoints of the port asset's production type.
                        For indexer = 0 To 5
                            neighbourHex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(islandX(islandId), islandY(islandId), 0, indexer + 1)
                            If neighbourHex.onmap AndAlso DrawMod.TGame.HandyFunctionsObj.IsHexSea(neighbourHex.x, neighbourHex.y, 0) Then
                                tempvalue2 = data.MapObj(0).HexObj(islandX(islandId), islandY(islandId)).LIStotalHistory(indexer)
                                If tempvalue2 > 0 Then
                                    tempvalue += tempvalue2
                                End If
                            End If
                        Next

                        With DrawMod.TGame.Data
                            portPointsSlot = .FindLibVar("portPoints", "SE_Data")
                        End With
                        tempvalue3 = CInt(DrawMod.TGame.Data.MapObj(0).HexObj(islandX(islandId), islandY(islandId)).GetHexLibVarValue(portPointsSlot) / 5)
                        If tempvalue3 > tempvalue Then
                            tempvalue = tempvalue3
                        End If

                        If islandrealPortAssetId(islandId) > 0 Then
                            tempvalue4 = CInt(Val(data.StringListObj(slotAssets).GetData(9, islandrealPortAssetId(islandId), 1)))
                            tempvalue5 = CInt(Val(data.StringListObj(slotProdType).GetData2(0, tempvalue4, 3, "portPoints", 4)))
                        End If

                        ai.AddLog("Island #" & islandId.ToString & ",  LIS: " & tempvalue.ToString & ", PortPoints: " & tempvalue5.ToString)

                        If tempvalue5 > tempvalue Then
                            tempvalue = tempvalue5
                        End If

                        If tempvalue > 0 Then

                            ' Capacity below need queues an upgrade weighted by the share missing.
                            ' For example, capacity 300 for a need of 500 gives 100 - 60 = 40.
                            If needed > tempvalue Then
                                PortUpgrades.AddWeight(islandX(islandId) * 1000 + islandY(islandId), 100 - CInt(100 * tempvalue / needed), islandX(islandId), islandY(islandId), islandId, 0, 0, True, False, False)
                                ai.AddLog("ADDED TO BPUL : Island #" & islandId.ToString & " TotalLIShistory: " & tempvalue.ToString & ", Needed: " & needed.ToString & ", Contracted: " & contracted.ToString)
                            End If

                            ' The hub island's need is raised to (need + 250) x 2 before the
                            ' downgrade test. A need of 100 therefore requires capacity above 4 x
                            ' 700 = 2800 before a downgrade is queued.
                            If hubIslandId = islandId Then
                                needed += 250
                                needed *= 2
                            End If

                            If tempvalue / 4 > needed Then
                                PortDowngrades.AddWeight(islandX(islandId) * 1000 + islandY(islandId), tempvalue - needed, islandX(islandId), islandY(islandId), islandId, 0, 0, True, False, False)
                                ai.AddLog("ADDED TO BDOWN : Island #" & islandId.ToString & " TotalLIShistory: " & tempvalue.ToString & ", Needed: " & needed.ToString & ", Contracted: " & contracted.ToString)
                            End If

                        End If
                    End If
                End If
            End If
        Next

        For slotcounter = 0 To data.StringListObj(slotAssets).Length
            tempvalue3 = CInt(Val(data.StringListObj(slotAssets).Data(slotcounter, 1)))

            ' Scans every asset row for makeshift ports (type 581), whatever their island.
            If tempvalue3 = 581 Then
                'Makeshift ports
                hexX = CInt(Val(data.StringListObj(slotAssets).Data(slotcounter, 3)))
                hexY = CInt(Val(data.StringListObj(slotAssets).Data(slotcounter, 4)))

                ' A makeshift port on an own hex with no LIS history on any sea-facing side is
                ' listed as obsolete, unless it sits on its island's own coordinate. Its asset id
                ' from column 9 goes into Data4.
                tempvalue = 0
                If hexX > 0 And hexY > 0 Then
                    If data.MapObj(0).HexObj(hexX, hexY).Regime = data.Turn Then

                        For indexer = 0 To 5
                            neighbourHex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, indexer + 1)
                            If neighbourHex.onmap AndAlso DrawMod.TGame.HandyFunctionsObj.IsHexSea(neighbourHex.x, neighbourHex.y, 0) Then
                                tempvalue2 = data.MapObj(0).HexObj(hexX, hexY).LIStotalHistory(indexer)
                                If tempvalue2 > 0 Then
                                    tempvalue += tempvalue2
                                End If
                            End If
                        Next

                        If tempvalue < 1 Then

                            islandId = iMap.Value(hexX, hexY)
                            If islandId > 0 Then
                                If Not (islandX(islandId) = hexX And islandY(islandId) = hexY) Then
                                    obsoletePortZones.AddWeight(hexX * 1000 + hexY, 1000, hexX, hexY, islandId, CInt(Val(data.StringListObj(slotAssets).Data(slotcounter, 9))), 0, True, False, False)
                                    ai.AddLog("ADDED TO BDOWN : Makeshift Port on " & hexX.ToString & "," & hexY.ToString & ".")
                                End If
                            End If

                        End If

                    End If
                End If
            End If
        Next

        Dim newAssetType As Integer
        Dim workerBonus As Integer

        ' Upgrades are applied in weight order, and at most one per call, because of the Exit For
        ' after the first change.
        PortUpgrades.ReverseSortHighSpeed(False)

        For slotcounter = 0 To PortUpgrades.Counter
            hexX2 = PortUpgrades.Data1(slotcounter)
            hexY2 = PortUpgrades.Data2(slotcounter)
            islandId = PortUpgrades.Data3(slotcounter)
            tempvalue = islandrealPortLevel(islandId)

            tempvalue2 = islandrealPortAssetId(islandId)
            If tempvalue2 > 0 Then
                hexX = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 3)))
                hexY = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 4)))
                tempvalue3 = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 1)))

                portBlocked = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 8)))

                ' Rows with a positive column 8 value are skipped, as are ports whose hex has no
                ' sea zone number, lies on another island or is not owned.
                If portBlocked < 1 And hexX > -1 And hexY > -1 Then

                    tempvalue5 = AIP.Value(hexX, hexY)
                    If tempvalue5 > 0 And iMap.Value(hexX, hexY) = islandId And data.MapObj(0).HexObj(hexX, hexY).Regime = data.Turn Then

                        tempvalue4 = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, tempvalue3, 2)))
                        newAssetType = 0
                        workerBonus = 0

                        ' Upgrade chain: 581 and 591 go to 571, 592 to 572 and 593 to 573, while
                        ' 571 to 574 each step up by one. The new level's worker bonus, from 20 to
                        ' 100, is added to the zone's worker key.
                        If tempvalue3 = 581 Then
                            newAssetType = 571
                            workerBonus = 20
                        End If

                        If tempvalue3 = 571 Then
                            newAssetType = 572
                            workerBonus = 40
                        End If

                        If tempvalue3 = 572 Then
                            newAssetType = 573
                            workerBonus = 60
                        End If

                        If tempvalue3 = 573 Then
                            newAssetType = 574
                            workerBonus = 80
                        End If

                        If tempvalue3 = 574 Then
                            newAssetType = 575
                            workerBonus = 100
                        End If

                        If tempvalue3 = 591 Then
                            newAssetType = 571
                            workerBonus = 20
                        End If
                        If tempvalue3 = 592 Then
                            newAssetType = 572
                            workerBonus = 40
                        End If
                        If tempvalue3 = 593 Then
                            newAssetType = 573
                            workerBonus = 60
                        End If

                        If newAssetType > 0 Then

                            data.StringListObj(slotAssets).SetData(9, tempvalue2, 1, newAssetType, False)

                            tempslot = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, tempvalue5, 1, "worker", 2)))
                            tempslot += workerBonus
                            data.StringListObj(slotZoneKeys).SetData2(0, tempvalue5, 1, "worker", 2, tempslot, False)

                            ai.AddLog("Upgraded Port Asset Type on island #" & islandId.ToString & " in " & hexX.ToString & "," & hexY.ToString & " to #" & newAssetType.ToString & ".")

                            Exit For

                        End If

                    End If
                End If

            End If

        Next

        'DOWNGRADE PORTS where less is needed.

        PortDowngrades.ReverseSortHighSpeed(False)

        ' Downgrades mirror upgrades but leave the worker key alone: 572 to 575 each step down by
        ' one, and 571 or any other type stays. Again at most one downgrade per call.
        For slotcounter = 0 To PortDowngrades.Counter

            hexX2 = PortDowngrades.Data1(slotcounter)
            hexY2 = PortDowngrades.Data2(slotcounter)
            islandId = PortDowngrades.Data3(slotcounter)
            tempvalue = islandrealPortLevel(islandId)
            tempvalue2 = islandrealPortAssetId(islandId)

            If tempvalue2 > 0 Then
                hexX = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 3)))
                hexY = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 4)))
                tempvalue3 = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 1)))

                portBlocked = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 8)))

                If portBlocked < 1 And hexX > -1 And hexY > -1 Then

                    tempvalue5 = AIP.Value(hexX, hexY)
                    If tempvalue5 > 0 And iMap.Value(hexX, hexY) = islandId And data.MapObj(0).HexObj(hexX, hexY).Regime = data.Turn Then

                        tempvalue4 = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, tempvalue3, 2)))
                        newAssetType = 0
                        workerBonus = 0

                        If tempvalue3 = 572 Then
                            newAssetType = 571
                        End If

                        If tempvalue3 = 573 Then
                            newAssetType = 572
                        End If

                        If tempvalue3 = 574 Then
                            newAssetType = 573
                        End If

                        If tempvalue3 = 575 Then
                            newAssetType = 574
                        End If

                        If newAssetType > 0 Then

                            data.StringListObj(slotAssets).SetData(9, tempvalue2, 1, newAssetType, False)

                            ai.AddLog("DOWNgraded Port Asset Type on island #" & islandId.ToString & " in " & hexX.ToString & "," & hexY.ToString & " to #" & newAssetType.ToString & ".")

                            Exit For

                        End If

                    End If
                End If

            End If

        Next

        obsoletePortZones.ReverseSortHighSpeed(False)

        ' A listed makeshift port whose type is now 572 to 575 is stepped down, which ends the
        ' loop. Any other type, including 581, has its asset row removed, and the loop goes on.
        For slotcounter = 0 To obsoletePortZones.Counter

            hexX2 = obsoletePortZones.Data1(slotcounter)
            hexY2 = obsoletePortZones.Data2(slotcounter)
            islandId = obsoletePortZones.Data3(slotcounter)
            tempvalue = 1
            tempvalue2 = obsoletePortZones.Data4(slotcounter)

            If tempvalue2 > 0 Then

                hexX = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 3)))
                hexY = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 4)))
                tempvalue3 = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 1)))

                portBlocked = CInt(Val(data.StringListObj(slotAssets).GetData(9, tempvalue2, 8)))

                If portBlocked < 1 And hexX > -1 And hexY > -1 Then

                    tempvalue5 = AIP.Value(hexX, hexY)
                    If tempvalue5 > 0 And iMap.Value(hexX, hexY) = islandId And data.MapObj(0).HexObj(hexX, hexY).Regime = data.Turn Then

                        tempvalue4 = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, tempvalue3, 2)))
                        newAssetType = 0
                        workerBonus = 0

                        If tempvalue3 = 572 Then
                            newAssetType = 571
                        End If

                        If tempvalue3 = 573 Then
                            newAssetType = 572
                        End If

                        If tempvalue3 = 574 Then
                            newAssetType = 573
                        End If

                        If tempvalue3 = 575 Then
                            newAssetType = 574
                        End If

                        If newAssetType > 0 Then

                            data.StringListObj(slotAssets).SetData(9, tempvalue2, 1, newAssetType, False)

                            ai.AddLog("DOWNgraded Port Asset Type on island #" & islandId.ToString & " in " & hexX.ToString & "," & hexY.ToString & " to #" & newAssetType.ToString & ".")

                            Exit For

                        End If

                        ' The row is found again by asset id in column 9 because earlier removals
                        ' may have shifted row indexes.
                        tempvalue4 = data.StringListObj(slotAssets).FindRow(9, tempvalue2)
                        If tempvalue4 > -1 Then
                            data.StringListObj(slotAssets).RemoveRow(tempvalue4)
                        End If

                    End If
                End If

            End If

        Next

        ai.AddLog("")
        ai.AddLog("Private Port for Seas without Port")

        Dim coastTradeZones As SimpleList = New SimpleList()
        Dim privatePortCandidates As SimpleList = New SimpleList()
        Dim tradeZonesWithPort As SimpleList = New SimpleList()

        Dim portTradeZone As Integer
        Dim hasMakeshiftPort As Boolean
        Dim privatePortLevel As Integer
        Dim navalPortLevel As Integer

        ' For each own hex near sea, looks at its sea neighbours that carry a sea zone number and
        ' records three things: their trade zones, which trade zones already have a port of any
        ' kind on this hex, and the hexes whose foreign-unit value is above 2.
        For x = 0 To AtsMapWidth
            For y = 0 To AtsMapHeight
                If data.MapObj(0).HexObj(x, y).Regime = data.Turn AndAlso ShortrangeLISpts.Value(x, y) > 0 Then
                    For dirIndex = 1 To 6

                        neighbourHex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, dirIndex)

                        If neighbourHex.onmap AndAlso (SeaMap.Value(neighbourHex.x, neighbourHex.y) > 0 And AIP.Value(neighbourHex.x, neighbourHex.y) > 0) Then

                            portTradeZone = CInt(Val(data.StringListObj(slotTraderZones).GetData(0, AIP.Value(neighbourHex.x, neighbourHex.y), 1)))
                            If portTradeZone > 0 Then

                                hasMakeshiftPort = False
                                navalPortLevel = 0
                                privatePortLevel = 0

                                For indexer = 0 To data.StringListObj(slotAssets).Length
                                    If CInt(Val(data.StringListObj(slotAssets).Data(indexer, 3))) = x Then
                                        If CInt(Val(data.StringListObj(slotAssets).Data(indexer, 4))) = y Then
                                            tempType = CInt(Val(data.StringListObj(slotAssets).Data(indexer, 1)))
                                            If tempType = 581 Then
                                                hasMakeshiftPort = True
                                            End If
                                            If tempType >= 591 And tempType <= 599 Then
                                                privatePortLevel = tempType - 590
                                            End If
                                            If tempType >= 571 And tempType <= 579 Then
                                                navalPortLevel = tempType - 570
                                            End If
                                        End If
                                    End If
                                Next

                                ' The same trade zone can be seen from many hexes. Every coastal
                                ' trade zone is recorded, whether or not a candidate or a port
                                ' exists.
                                coastTradeZones.AddWeight(portTradeZone, 1, 0, 0, 0, 0, 0, True, False, False)

                                If foreignUnitsMap.Value(x, y) > 2 Then
                                    privatePortCandidates.Add(portTradeZone, 1, x, y, 0, 0, 0, False, False)
                                End If
                                If hasMakeshiftPort Or privatePortLevel > 0 Or navalPortLevel > 0 Then
                                    tradeZonesWithPort.AddWeight(portTradeZone, 1 + privatePortLevel + navalPortLevel, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        End If

                    Next
                End If
            Next
        Next

        For slotcounter = 0 To coastTradeZones.Counter

            portTradeZone = coastTradeZones.Id(slotcounter)
            tempvalue = tradeZonesWithPort.FindWeight(portTradeZone, -1, -1, -1, -1, -1)

            ' A coastal trade zone with no port on any of this regime's coastal hexes gets at most
            ' one private level-1 port (591).
            If tempvalue < 1 Then

                ai.AddLog("************** MTH ID # " & portTradeZone.ToString & " needs Port!!")

                ImportNodes = New SimpleList

                For indexer = 0 To privatePortCandidates.Counter
                    If privatePortCandidates.Id(indexer) = portTradeZone Then

                        tempvalue2 = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, AIP.Value(privatePortCandidates.Data1(indexer), privatePortCandidates.Data2(indexer)), 1, "pop", 2)))

                        ' Candidates need a zone population of at least 150 plus a random amount
                        ' from 50, and they must pass a random roll from 0 that falls below diff +
                        ' 10, so higher difficulty builds more often.
                        If tempvalue2 >= 150 + DrawMod.RandyNumber.Next(50, 600) And DrawMod.RandyNumber.Next(0, 45) < diff + 10 AndAlso data.MapObj(0).HexObj(privatePortCandidates.Data1(indexer), privatePortCandidates.Data2(indexer)).Regime = data.Turn Then

                            ImportNodes.Add(1, 1, privatePortCandidates.Data1(indexer), privatePortCandidates.Data2(indexer), 0, 0, 0, False, False)

                            ai.AddLog("--Possible Hex for Port: " & privatePortCandidates.Data1(indexer).ToString & "," & privatePortCandidates.Data2(indexer).ToString & ".")

                        End If

                    End If
                Next

                If ImportNodes.Counter > -1 Then

                    ' All candidates carry weight 1, so the pick among them is random.
                    tempvalue2 = ImportNodes.GetRandomSlotbasedOnWeightWithSeed(DrawMod.RandyNumber.Next(10, 1000))
                    If tempvalue2 > -1 Then

                        x = ImportNodes.Data1(tempvalue2)
                        y = ImportNodes.Data2(tempvalue2)
                        ' Placed directly through Helper_AddAsset, with no credits read or
                        ' charged.
                        DrawMod.TGame.EventRelatedObj.Helper_AddAsset(AIP.Value(x, y), x, y, 591, False)

                        ai.AddLog("---->>> CONSTRUCTED PRIV PORT LEVEL 1 AT: " & x.ToString & "," & y.ToString & ".")

                    End If
                End If

            End If
        Next

        ' Logs the regime names gathered in iWar, or "Nothing" when the list is empty.
        ai.AddLog("")
        ai.AddLog("iWar list")
        For slotcounter = 0 To iWar.Counter
            ai.AddLog(data.RegimeObj(DrawMod.TGame.HandyFunctionsObj.GetRegimeByID(iWar.Id(slotcounter))).Name)
        Next
        If iWar.Counter = -1 Then
            ai.AddLog("Nothing")
        End If
        ' Writes the whole log under lTempLog, then clears it so the next pass starts empty.
        ai.WriteLog(lTempLog)

        ai.ClearLog()
    End Sub

End Class
