' Grades every island on the map for the current regime, then decides which islands may or must
' get a new SHQ and which are abandoned, filling the public per-island arrays indexed by island
' number. DoOceanAnalysis_AllowAddNewSHQs reads island numbers from iMap, reference hexes from
' islandX and islandY, and values from iAll, iFriendly and islandStartEconomicLevel, none of which
' it fills. It sums population, mining yield, assets, troops and hex ownership per island, ranks
' the islands to pick a core island at economic level 4, and grades the rest as level 1 or 2. It
' may then lower weak level-1 islands to -1 (abandon). Levels are smoothed across turns through
' two historical variables on each island's SHQ unit and a per-island abandon key in the regime's
' key list, and each step is written to the AI log.
Option Strict Off
Option Explicit On

Partial Public Class Shadow_Strategic_AI

    ''' <summary>
    ''' Per-island lists queried with FindData(island, 1). The abandon checks compare the friendly
    ''' value with the all-sides value, and the all-sides value with its average over islands.
    ''' </summary>
    Public iAll As SimpleList
    Public iFriendly As SimpleList

    ''' <summary>
    ''' Reference hex of each island, indexed by island number. closestEnemy and friendlyRefDist are
    ''' only read at this hex.
    ''' </summary>
    Public islandX() As Integer
    Public islandY() As Integer

    ''' <summary>
    ''' Indexed by island number and sized maxZone + 900. Set True for the core island and for
    ''' islands whose weighted economy beats the threshold, and forced False for islands at level
    ''' -1.
    ''' </summary>
    Public islandNewSHQAllowed() As Boolean
    ''' <summary>
    ''' Recomputed from False on every run that reaches the final pass. Set True when a graded
    ''' island has no SHQ, or when it shares the core island's SHQ as handled in the final loop.
    ''' </summary>
    Public islandMustHaveNewSHQ() As Boolean

    ''' <summary>
    ''' Grading gives 4 for the core island, 2 for a resource island with a good troop ratio, 1 for
    ''' a minimal island, -1 for abandoned and 0 for islands without friendly hexes. The final pass
    ''' may also restore a level stored on the island's SHQ.
    ''' </summary>
    Public islandEconomicLevel() As Integer
    ''' <summary>
    ''' Read here but never written. A -1 keeps an island whose level is 0 or below in abandon mode.
    ''' </summary>
    Public islandStartEconomicLevel() As Integer

    ''' <summary>
    ''' SHQ unit number finally used for each island, copied from factionShqIsland after duplicate
    ''' claims were cleared. It is -1 when no SHQ was found and 0 when the SHQ was cleared as a
    ''' duplicate.
    ''' </summary>
    Public islandSHQNr() As Integer

    ''' <summary>
    ''' Runs the whole analysis in one pass. When iMap holds no island it returns early and does not
    ''' size or fill the public arrays, so they keep their earlier contents.
    ''' </summary>
    Public Sub DoOceanAnalysis_AllowAddNewSHQs()
        Dim fnr As Integer
        Dim LE As Integer
        Dim helpstring As String

        ai.ClearLog()

        Dim logLabel As String = "8003_DoOceansAnalysis_NewSHQs"

        ' slotRegimes is the regime string list. Column 12 holds a regime's HQ location id, and
        ' column 1 flags the regimes that are counted as foreign factions.
        slotRegimes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
        Dim RegimeSHQ As Integer
        Dim SHQLoc As Integer
        RegimeSHQ = Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 12))
        SHQLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(RegimeSHQ)

        Dim iZones As AIMatrix = New AIMatrix(ai)

        Dim x As Integer
        Dim y As Integer

        Dim zoneCounter As Integer
        Dim zoneRegimeLoc As Integer
        Dim zoneArea As Integer

        Dim iCore As AIMatrix

        Dim friendlyOilFields() As Integer
        Dim friendlyMetalFields() As Integer
        Dim friendlyRareFields() As Integer

        Dim enemyOilFields() As Integer
        Dim enemyMetalFields() As Integer
        Dim enemyRareFields() As Integer

        Dim friendlyBaseWorker() As Integer
        Dim friendlyBaseCivilian() As Integer
        Dim friendlyBaseFreefolk() As Integer

        Dim enemyBaseWorker() As Integer
        Dim enemyBaseCivilian() As Integer
        Dim enemyBaseFreefolk() As Integer

        Dim foreignFactionHexes() As Integer

        Dim friendlyarmyAsset() As Integer
        Dim friendlyEconomyAsset() As Integer

        Dim NeutralTroops() As Integer
        Dim friendlyTroops() As Integer
        Dim enemyTroops() As Integer

        Dim friendlyHexes() As Integer
        Dim NeutralHexes() As Integer
        Dim enemyHexes() As Integer

        Dim unitIslandCounter() As Integer

        Dim coreIsland As Integer

        Dim zonePop As Integer
        Dim zoneFreefolk As Integer
        Dim zoneWorker As Integer
        Dim shqIsland As Integer

        Dim attackValue As Single

        Dim storedLevel As Integer

        Dim hisNr As Integer

        Dim assetCategory As Integer

        Dim abandonFlag As Integer

        Dim isAbandonableIsland As Boolean
        Dim canAbandon As Boolean

        Dim testRegime As Integer
        Dim hqLocId As Integer
        Dim hqLoc As Integer
        Dim hqX As Integer
        Dim hqY As Integer

        Dim mainBloc() As Boolean

        Dim closestEnemy() As Integer
        Dim farthestFriendly() As Integer

        Dim factionShqIsland() As Integer
        Dim availSHQ() As Integer

        Dim hisValue As Integer

        Dim mapWidth As Integer
        Dim mapHeight As Integer

        Dim found As Integer

        Dim LibVarStackNr As Integer


        mapWidth = data.MapObj(0).MapWidth
        mapHeight = data.MapObj(0).MapHeight

        ' Index of the hex library variable that holds each hex's zone number.
        LibVarStackNr = data.FindLibVar("Zones", "SE_Data")

        Dim maxZone As Integer
        maxZone = 0

        iCore = New AIMatrix(ai)

        ' Finds the highest island number in iMap. Islands are numbered from 1, and 0 means the
        ' hex is on no island.
        For x = 0 To mapWidth
            For y = 0 To mapHeight

                iZones.Value(x, y) = data.MapObj(0).HexObj(x, y).GetHexLibVarValue(LibVarStackNr)
                If iMap.Value(x, y) > maxZone Then
                    maxZone = iMap.Value(x, y)
                End If

                If data.MapObj(0).HexObj(x, y).Regime = data.Turn Then

                    iCore.Value(x, y) = 1
                End If

            Next
        Next

        ' With no island there is nothing to grade, and the method leaves before anything is
        ' logged or written.
        If maxZone < 1 Then
            Exit Sub
        End If


        iCore.ExpandAndAddValueForAnyRegime(99, False, 9999, True)

        ' These public arrays get 900 slots beyond the highest island number, but the loops here
        ' only touch indices up to maxZone.
        ReDim islandNewSHQAllowed(maxZone + 900)
        ReDim islandEconomicLevel(maxZone + 900)
        ReDim islandMustHaveNewSHQ(maxZone + 900)
        ReDim islandSHQNr(maxZone + 900)
        If DrawMod.TGame.Data.Turn = 6 Then
            fnr = fnr
        End If

        ' Defaults for every island. The allowed flag is cleared again before scoring, so only the
        ' grading below turns it back on.
        For fnr = 0 To maxZone
            islandNewSHQAllowed(fnr) = True
            islandEconomicLevel(fnr) = 0
        Next

        Dim newIslandRange As AIMatrix
        Dim friendlyRefDist As AIMatrix
        newIslandRange = New AIMatrix(ai)
        friendlyRefDist = New AIMatrix(ai)

        For x = 0 To mapWidth
            For y = 0 To mapHeight

                ' newIslandRange marks foreign land hexes that hold units. friendlyRefDist marks
                ' an island's reference hex when it is friendly land holding units.
                If iMap.Value(x, y) > 0 Then


                    If ai.game.HandyFunctionsObj.IsHexSea(x, y, 0) = False And (data.MapObj(0).HexObj(x, y).Regime = data.Turn) = False Then
                        If ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                            newIslandRange.Value(x, y) = 1
                        End If
                    End If

                    If islandX(iMap.Value(x, y)) = x And islandY(iMap.Value(x, y)) = y Then
                        If ai.game.HandyFunctionsObj.IsHexSea(x, y, 0) = False And data.MapObj(0).HexObj(x, y).Regime = data.Turn Then
                            If ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                                friendlyRefDist.Value(x, y) = 1
                            End If
                        End If

                    End If

                End If
            Next
        Next

        ' closestEnemy later reads this matrix at an island's reference hex. Smaller values there
        ' fall into the stronger penalty bands of the attack ratio.
        newIslandRange.ExpandAndAddValueForAnyRegime(19, True, 9999, False)
        newIslandRange.SetValueXToValueY(0, 99)

        ' farthestFriendly keeps the largest value of this matrix found under any friendly unit on
        ' the island. That value is only logged.
        friendlyRefDist.ExpandAndAddValueForAnyRegime(19, True, 9999, False)
        friendlyRefDist.SetValueXToValueY(0, 99)

        ' found is recomputed as the highest island number, which matches maxZone, and it sizes
        ' the per-island sums below.
        found = 0
        For x = 0 To mapWidth
            For y = 0 To mapHeight

                iZones.Value(x, y) = data.MapObj(0).HexObj(x, y).GetHexLibVarValue(LibVarStackNr)
                If iMap.Value(x, y) > found Then
                    found = iMap.Value(x, y)
                End If
            Next y
        Next x

        ReDim friendlyBaseWorker(found)
        ReDim friendlyBaseCivilian(found)
        ReDim friendlyBaseFreefolk(found)
        ReDim enemyBaseWorker(found)
        ReDim enemyBaseCivilian(found)
        ReDim enemyBaseFreefolk(found)
        ReDim foreignFactionHexes(found)

        ReDim friendlyHexes(found)
        ReDim NeutralHexes(found)
        ReDim enemyHexes(found)

        ReDim friendlyMetalFields(found)
        ReDim friendlyRareFields(found)
        ReDim friendlyOilFields(found)
        ReDim enemyMetalFields(found)
        ReDim enemyRareFields(found)
        ReDim enemyOilFields(found)

        ReDim friendlyarmyAsset(found)
        ReDim friendlyEconomyAsset(found)

        ReDim friendlyTroops(found)
        ReDim enemyTroops(found)
        ReDim NeutralTroops(found)

        ReDim closestEnemy(found)
        ReDim farthestFriendly(found)

        ' Indexed by unit number, this records which island has claimed a unit as its SHQ, with 0
        ' meaning unclaimed. A unit already claimed by one island is cleared from the next island
        ' that names it.
        ReDim unitIslandCounter(data.UnitCounter)
        ReDim mainBloc(found)
        ReDim factionShqIsland(found)

        ' testRegime is the regime id, while data.Turn is the regime index used for hex ownership.
        ' Zones are matched by id and hexes by index.
        testRegime = data.RegimeObj(data.Turn).id

        hqLocId = Val(DrawMod.TGame.Data.StringListObj(slotRegimes).GetData(0, testRegime, 12))
        ' hqX stays -1 when the regime has no HQ location, and then no island is marked as main
        ' bloc.
        hqX = -1
        If hqLocId > 0 Then
            hqLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(hqLocId)
            If hqLoc > -1 Then
                hqX = data.LocObj(hqLoc).X
                hqY = data.LocObj(hqLoc).Y
            End If
        End If

        ReDim availSHQ(found)

        ' Resets islands 0..found. No island may get a new SHQ until it is graded. closestEnemy
        ' starts at 9999 so any matrix value read later is smaller, and -1 marks that no SHQ was
        ' found.
        For coreIsland = 0 To found
            islandNewSHQAllowed(coreIsland) = False

            closestEnemy(coreIsland) = 9999
            factionShqIsland(coreIsland) = -1
        Next


        'GETTING SUMS


        For zoneCounter = 0 To Val(data.StringListObj(slotZones).Length)

            Dim zoneNr As Integer

            ' Zone rows run from 0 to Length inclusive. The columns used are 0 for the zone
            ' number, 6 for the location id, 8 for the owning regime id, and 10 and 11 for the
            ' zone's hex.
            zoneNr = Val(data.StringListObj(slotZones).Data(zoneCounter, 0))

            zoneRegimeLoc = Val(data.StringListObj(slotZones).Data(zoneCounter, 6))
            zoneArea = Val(data.StringListObj(slotZones).Data(zoneCounter, 8))
            x = Val(data.StringListObj(slotZones).Data(zoneCounter, 10))
            y = Val(data.StringListObj(slotZones).Data(zoneCounter, 11))


            ' For a friendly zone with a valid location, the location's hex replaces the zone hex.
            ' The first location with an HQ on an island sets that island's SHQ, and later ones on
            ' the same island are ignored.
            If zoneRegimeLoc > 0 Then


                zoneRegimeLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(zoneRegimeLoc)
                If zoneRegimeLoc > -1 And zoneArea = testRegime Then
                    x = data.LocObj(zoneRegimeLoc).X
                    y = data.LocObj(zoneRegimeLoc).Y
                    found = iMap.Value(x, y)
                    If data.LocObj(zoneRegimeLoc).HQ > -1 And found > 0 Then
                        If factionShqIsland(found) = -1 Then
                            factionShqIsland(found) = data.LocObj(zoneRegimeLoc).HQ
                        End If

                    End If


                End If

            End If

            ' Zones whose hex has x = 0 are not summed. Population figures come from the zone key
            ' list by name. They go to the friendly side only when the zone's owner id matches
            ' testRegime, and every other owner counts as enemy.
            If x > 0 Then
                found = iMap.Value(x, y)
                If found > 0 Then
                    zoneWorker = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneNr, 1, "worker", 2))
                    zonePop = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneNr, 1, "pop", 2))
                    zoneFreefolk = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneNr, 1, "freefolk", 2))


                    If zoneArea = testRegime Then
                        friendlyBaseWorker(found) += zoneWorker
                        friendlyBaseCivilian(found) += zonePop
                        friendlyBaseFreefolk(found) += zoneFreefolk

                    Else
                        enemyBaseWorker(found) += zoneWorker
                        enemyBaseCivilian(found) += zonePop
                        enemyBaseFreefolk(found) += zoneFreefolk
                    End If

                End If
            End If

        Next zoneCounter

        Dim mineType As Integer


        Dim mineReserve As Integer
        Dim mineEase As Integer

        ' Hex library variables for mine type (1 oil, 2 metal, 3 rare, per the inline notes),
        ' remaining reserve and ease.
        mineType = DrawMod.TGame.Data.FindLibVar("MiningType", "SE_Data")
        mineReserve = DrawMod.TGame.Data.FindLibVar("MiningReserve", "SE_Data")
        mineEase = DrawMod.TGame.Data.FindLibVar("MiningEase", "SE_Data")

        For x = 0 To mapWidth
            For y = 0 To mapHeight

                zoneRegimeLoc = DrawMod.TGame.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(mineType)
                zonePop = DrawMod.TGame.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(mineReserve)
                zoneWorker = DrawMod.TGame.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(mineEase)

                found = iMap.Value(x, y)
                If found > 0 And zoneRegimeLoc > 0 Then

                    If data.Turn = data.MapObj(0).HexObj(x, y).Regime Then
                        ' Yield is ease scaled by how full the reserve is, capped at full. Oil
                        ' saturates at 5000, metal at 3000 and rare at 1000. Example: an oil
                        ' reserve of 2500 with ease 40 gives Min(1, 0.5) * 40 = 20, and a reserve
                        ' of 8000 gives 40. The result is stored as an Integer.
                        If zoneRegimeLoc = 1 Then 'oil
                            zoneFreefolk = Math.Min(1, zonePop * 1 / 5000) * zoneWorker
                            friendlyOilFields(found) += zoneFreefolk
                        ElseIf zoneRegimeLoc = 2 Then 'metal
                            zoneFreefolk = Math.Min(1, zonePop * 1 / 3000) * zoneWorker
                            friendlyMetalFields(found) += zoneFreefolk
                        ElseIf zoneRegimeLoc = 3 Then 'rare
                            zoneFreefolk = Math.Min(1, zonePop * 1 / 1000) * zoneWorker
                            friendlyRareFields(found) += zoneFreefolk
                        End If
                    Else
                        ' Any hex not owned by the current regime counts as enemy here, unowned
                        ' hexes included.
                        If zoneRegimeLoc = 1 Then 'oil
                            zoneFreefolk = Math.Min(1, zonePop * 1 / 5000) * zoneWorker
                            enemyOilFields(found) += zoneFreefolk
                        ElseIf zoneRegimeLoc = 2 Then 'metal
                            zoneFreefolk = Math.Min(1, zonePop * 1 / 3000) * zoneWorker
                            enemyMetalFields(found) += zoneFreefolk
                        ElseIf zoneRegimeLoc = 3 Then 'rare
                            zoneFreefolk = Math.Min(1, zonePop * 1 / 1000) * zoneWorker
                            enemyRareFields(found) += zoneFreefolk
                        End If

                    End If

                End If

                If found > 0 Then

                    ' Counts island hexes held by another regime whose index is above 1 and whose
                    ' column 1 in slotRegimes is 1. Any such hex later blocks abandoning the
                    ' island and keeps the island out of abandonSlots.
                    If data.Turn <> data.MapObj(0).HexObj(x, y).Regime AndAlso data.MapObj(0).HexObj(x, y).Regime > 1 Then
                        zonePop = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(data.MapObj(0).HexObj(x, y).Regime).id, 1))

                        If zonePop = 1 Then

                            foreignFactionHexes(found) += 1
                        End If
                    End If
                End If

            Next
        Next

        ' Asset rows use column 1 for the asset type (must be above 0), column 2 for the value
        ' summed, columns 3 and 4 for the hex, and column 8, which must be below 1. Only assets on
        ' friendly island hexes count.
        For zoneCounter = 0 To Val(data.StringListObj(slotAssets).Length)
            fnr = Val(data.StringListObj(slotAssets).Data(zoneCounter, 1))
            LE = Val(data.StringListObj(slotAssets).Data(zoneCounter, 2))
            x = Val(data.StringListObj(slotAssets).Data(zoneCounter, 3))
            y = Val(data.StringListObj(slotAssets).Data(zoneCounter, 4))
            zoneArea = Val(data.StringListObj(slotAssets).Data(zoneCounter, 5))
            zonePop = Val(data.StringListObj(slotAssets).Data(zoneCounter, 8))

            If zonePop < 1 And x > -1 And fnr > 0 Then
                found = iMap.Value(x, y)
                If found > 0 Then
                    If data.MapObj(0).HexObj(x, y).Regime = data.Turn Then
                        ' Column 27 of the asset type list decides the bucket. Categories 4 or 5
                        ' add to the army figure (logged as Cor.Ast and used in the ranking
                        ' score). Categories 1 to 3 add to the economy figure (Res.Ast, used in
                        ' the economy threshold). Other categories are ignored.
                        assetCategory = Val(data.StringListObj(slotAssetTypes).GetData(0, fnr, 27))
                        If assetCategory = 4 Or assetCategory = 5 Then
                            friendlyarmyAsset(found) += LE
                        ElseIf assetCategory = 1 Or assetCategory = 2 Or assetCategory = 3 Then
                            friendlyEconomyAsset(found) += LE
                        End If
                    End If
                End If
            End If

        Next zoneCounter

        For fnr = 0 To data.UnitCounter
            ' Only units with PreDef -1 that stand on the map count. Each adds its absolute power
            ' points to a side chosen by the owner of its hex, not by the unit's own regime.
            If data.UnitObj(fnr).PreDef = -1 And data.UnitObj(fnr).X > -1 Then


                x = data.UnitObj(fnr).X
                y = data.UnitObj(fnr).Y
                zoneRegimeLoc = DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(fnr, False, True)

                found = iMap.Value(x, y)
                If found > 0 Then

                    If data.Turn = data.MapObj(0).HexObj(x, y).Regime Then

                        friendlyTroops(found) += zoneRegimeLoc
                        ' Keeps the largest friendlyRefDist value under a friendly unit. That is
                        ' why the log labels it FarthestFr.
                        If friendlyRefDist.Value(x, y) > farthestFriendly(found) Then
                            farthestFriendly(found) = friendlyRefDist.Value(x, y)
                        End If

                    ElseIf data.MapObj(0).HexObj(x, y).Regime > 0 Then

                        ' Units on hexes owned by a regime with relation 1 to the current regime
                        ' count as neutral, and any other owner counts as enemy. Units on unowned
                        ' hexes are counted on no side.
                        If data.RegimeObj(data.Turn).RegimeRel(data.MapObj(0).HexObj(x, y).Regime) = 1 Then
                            NeutralTroops(found) += zoneRegimeLoc
                        Else
                            enemyTroops(found) += zoneRegimeLoc
                        End If

                    End If

                    ' closestEnemy is only updated when a unit stands on the island's reference
                    ' hex, so otherwise it stays at 9999.
                    If x = islandX(found) And y = islandY(found) Then
                        If newIslandRange.Value(x, y) < closestEnemy(found) Then
                            closestEnemy(found) = newIslandRange.Value(x, y)
                        End If
                    End If
                End If
            End If
        Next

        For x = 0 To mapWidth
            For y = 0 To mapHeight

                found = iMap.Value(x, y)
                If found > 0 Then


                    If data.Turn = data.MapObj(0).HexObj(x, y).Regime Then

                        ' friendlyHexes > 0 is the test used throughout for an island where the
                        ' regime holds ground.
                        friendlyHexes(found) += 1


                    ElseIf data.MapObj(0).HexObj(x, y).Regime > 0 Then

                        If data.RegimeObj(data.Turn).RegimeRel(data.MapObj(0).HexObj(x, y).Regime) = 1 Then
                            NeutralHexes(found) += 1
                        Else
                            enemyHexes(found) += 1
                        End If

                    End If



                End If
            Next
        Next

        ' Logs each island with friendly hexes. Resource yields show as friendly:enemy.
        ai.AddLog("Island FRIENDLY ECONOMY+RES Stats (*=capitol)")
        For fnr = 1 To maxZone

            If friendlyHexes(fnr) > 0 Then
                helpstring = "Island #" & fnr.ToString & ": "
                If factionShqIsland(fnr) > -1 Then
                    helpstring += "SHQ: " & data.UnitObj(factionShqIsland(fnr)).Name & ", "
                Else
                    helpstring += "SHQ: None, "
                End If

                helpstring += "Pop: " & friendlyBaseCivilian(fnr).ToString & ", "
                helpstring += "Work: " & friendlyBaseWorker(fnr).ToString & ", "
                helpstring += "FreeF: " & friendlyBaseFreefolk(fnr).ToString & ", "
                helpstring += "Cor.Ast: " & friendlyarmyAsset(fnr).ToString & ", "
                helpstring += "Res.Ast: " & friendlyEconomyAsset(fnr).ToString & ", "
                helpstring += "Oil: " & friendlyOilFields(fnr).ToString & ":" & enemyOilFields(fnr).ToString & ", "
                helpstring += "Metal: " & friendlyMetalFields(fnr).ToString & ":" & enemyMetalFields(fnr).ToString & ", "
                helpstring += "Rare: " & friendlyRareFields(fnr).ToString & ":" & enemyRareFields(fnr).ToString & "."

                ' Islands holding the regime HQ are marked with * and flagged as main bloc, which
                ' doubles their ranking score. mainBloc is only set here, so this logging loop
                ' must run before the ranking.
                If hqX > -1 AndAlso iMap.Value(hqX, hqY) = fnr Then
                    helpstring += "*"
                    mainBloc(fnr) = True
                End If


                ai.AddLog(helpstring)

            End If

        Next

        ai.AddLog("Island MILITARY Stats")
        For fnr = 1 To maxZone

            If friendlyHexes(fnr) > 0 Then
                helpstring = "Island #" & fnr.ToString & ": "
                If factionShqIsland(fnr) > -1 Then
                    helpstring += "SHQ: " & data.UnitObj(factionShqIsland(fnr)).Name & ", "
                Else
                    helpstring += "SHQ: None, "
                End If

                helpstring += "FrNeEnHex: " & friendlyHexes(fnr).ToString & ":" & NeutralHexes(fnr).ToString & ":" & enemyHexes(fnr).ToString & ", "
                helpstring += "FriendlyTr: " & friendlyTroops(fnr).ToString & ", "
                helpstring += "NeutralTr: " & NeutralTroops(fnr).ToString & ", "
                helpstring += "EnemyTr: " & enemyTroops(fnr).ToString & ", "
                helpstring += "ClosestEn: " & closestEnemy(fnr).ToString & ", "
                helpstring += "FarthestFr: " & farthestFriendly(fnr).ToString & "."

                ai.AddLog(helpstring)

            End If

        Next

        ai.AddLog("")

        Dim SortLij As New SimpleList

        For fnr = 1 To maxZone
            If friendlyHexes(fnr) > 0 Then

                ' The ranking score is workers times the square root of army assets plus one,
                ' doubled for the main bloc and stored as an Integer. Example: 50 workers and 8
                ' army assets give 50 * 3 = 150, or 300 on the HQ island.
                found = friendlyBaseWorker(fnr) * Math.Sqrt(friendlyarmyAsset(fnr) + 1)

                If mainBloc(fnr) Then
                    found *= 2
                End If


                SortLij.Add(fnr, found, 0, 0, 0, 0, 0, True, False)

            End If
        Next
        ' After the reverse sort, entry 0 is taken as the core island.
        SortLij.ReverseSortHighSpeed(False)

        Dim eCount As Integer


        eCount = 0

        ' The core island gets level 4 and registers its SHQ first, so any other island naming the
        ' same unit loses it below. The > 0 tests treat a unit number of 0 as no SHQ.
        If SortLij.Counter > -1 Then
            coreIsland = SortLij.Id(0)
            islandEconomicLevel(coreIsland) = 4
            helpstring = "No SHQ"
            If factionShqIsland(coreIsland) > 0 Then
                unitIslandCounter(factionShqIsland(coreIsland)) = coreIsland
                helpstring = data.UnitObj(factionShqIsland(coreIsland)).Name
            End If
            ai.AddLog("Core Island = #" & coreIsland.ToString & ", Economy Level = 4, SHQ: " & helpstring)
            islandNewSHQAllowed(coreIsland) = True


            ' eCount is the core island's weighted economy spread over 4 + maxZone, and it is the
            ' bar other islands must beat. The weights are 1 for economy assets, 1 for oil, 2 for
            ' metal and 4 for rare, with enemy-held fields at 0.33, 0.66 and 1. Example: assets
            ' 100, oil 20, metal 10, rare 5 and enemy oil 9 give 100 + 20 + 20 + 20 + 3 = 163.
            ' With maxZone 6 that is 163 / 10, stored as 16.
            eCount += friendlyEconomyAsset(coreIsland)
            eCount += friendlyOilFields(coreIsland) * 1
            eCount += friendlyMetalFields(coreIsland) * 2
            eCount += friendlyRareFields(coreIsland) * 4
            eCount += CInt(enemyOilFields(coreIsland) * 0.33)
            eCount += CInt(enemyMetalFields(coreIsland) * 0.66)
            eCount += enemyRareFields(coreIsland) * 1

            eCount = eCount / (4 + maxZone)
        End If

        If data.Turn = 5 Then
            fnr = fnr
        End If

        For fnr = 1 To maxZone

            ' Grades every other friendly island. The core island is skipped because its level is
            ' already 4, and every island entering here leaves with level 1 or 2.
            If friendlyHexes(fnr) > 0 And islandEconomicLevel(fnr) < 1 Then

                LE = 0
                LE += friendlyEconomyAsset(fnr)
                LE += friendlyOilFields(fnr) * 1
                LE += friendlyMetalFields(fnr) * 2
                LE += friendlyRareFields(fnr) * 4
                LE += CInt(enemyOilFields(fnr) * 0.33)
                LE += CInt(enemyMetalFields(fnr) * 0.66)
                LE += enemyRareFields(fnr) * 1


                ' The troop ratio is friendly power over enemy power plus one plus a quarter of
                ' neutral power, so an empty enemy side never divides by zero. Example: 60
                ' friendly, 10 enemy and 20 neutral give 60 / 16 = 3.75.
                attackValue = friendlyTroops(fnr) / (enemyTroops(fnr) + 1 + NeutralTroops(fnr) / 4)


                ' Distance bands: values 0 to 8 scale the ratio from 0.2 up to 0.9, and 9 to 11
                ' leave it unchanged. Thresholds 12, 16 and 22 stack multipliers, so an island
                ' still at 9999 gets 1.25 * 1.33 * 1.5, about 2.49. Example: 3.75 at value 2
                ' becomes 1.125.
                If closestEnemy(fnr) <= 1 Then ' 0, 1
                    attackValue = attackValue * 0.2
                End If
                If closestEnemy(fnr) = 2 Then
                    attackValue = attackValue * 0.3
                End If
                If closestEnemy(fnr) = 3 Then
                    attackValue = attackValue * 0.4
                End If
                If closestEnemy(fnr) = 4 Then
                    attackValue = attackValue * 0.5
                End If
                If closestEnemy(fnr) = 5 Then
                    attackValue = attackValue * 0.6
                End If
                If closestEnemy(fnr) = 6 Then
                    attackValue = attackValue * 0.7
                End If
                If closestEnemy(fnr) = 7 Then
                    attackValue = attackValue * 0.8
                End If
                If closestEnemy(fnr) = 8 Then
                    attackValue = attackValue * 0.9
                End If
                If closestEnemy(fnr) >= 12 Then
                    attackValue = attackValue * 1.25
                End If
                If closestEnemy(fnr) >= 16 Then
                    attackValue = attackValue * 1.33
                End If
                If closestEnemy(fnr) >= 22 Then
                    attackValue = attackValue * 1.5
                End If

                ' An island above the bar is a resource island at level 2 when its adjusted ratio
                ' is at least 1, and level 1 otherwise, and both may get a new SHQ. An island at
                ' or below the bar gets level 1 without that permission.
                If LE > eCount Then
                    coreIsland = fnr

                    If attackValue < 1 Then
                        'LOW ECONOMY, bad military ratio
                        islandEconomicLevel(coreIsland) = 1
                        ai.AddLog("Island #" & coreIsland.ToString & " has a friendly troops ratio of " & attackValue.ToString() & ".")

                    Else
                        'MIDDLE ECONOMY, good military ratio
                        islandEconomicLevel(coreIsland) = 2
                    End If

                    helpstring = "No SHQ"
                    ' If another island already claimed this SHQ unit, the reference is set to 0,
                    ' which the later > 0 tests read as no SHQ.
                    If factionShqIsland(coreIsland) > 0 Then
                        If unitIslandCounter(factionShqIsland(coreIsland)) > 0 Then
                            factionShqIsland(coreIsland) = 0
                            ai.AddLog("Island #" & coreIsland.ToString & " SHQ wiped because already assigned.")
                        Else
                            unitIslandCounter(factionShqIsland(coreIsland)) = coreIsland
                            helpstring = data.UnitObj(factionShqIsland(coreIsland)).Name
                        End If
                    End If
                    If islandEconomicLevel(coreIsland) = 1 Then
                        ai.AddLog("Minimal Island = #" & coreIsland.ToString & ", Economy Level = 1, SHQ: " & helpstring)

                    Else
                        ai.AddLog("Resource Island = #" & coreIsland.ToString & ", Economy Level = 2, SHQ: " & helpstring)

                    End If

                    islandNewSHQAllowed(coreIsland) = True
                Else
                    'MINIMAL economy, weak island

                    coreIsland = fnr
                    islandEconomicLevel(coreIsland) = 1
                    ai.AddLog("Island #" & coreIsland.ToString & " has a friendly troops ratio of " & attackValue.ToString() & ".")
                End If

            End If

        Next

        For fnr = 1 To maxZone
            ' Reads the abandon flag that this method writes at its end, which is 1 for islands
            ' left at level -1 on an earlier run. Islands with that flag set, or without friendly
            ' troops, are not given level 1 here.
            abandonFlag = Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "System_abandon_island" & fnr.ToString, 2))
            If friendlyHexes(fnr) > 0 And islandEconomicLevel(fnr) < 1 And abandonFlag < 1 Then

                isAbandonableIsland = False
                If friendlyTroops(fnr) > 0 Then
                    isAbandonableIsland = True
                End If

                If isAbandonableIsland Then

                    coreIsland = fnr
                    islandEconomicLevel(coreIsland) = 1


                    helpstring = "No SHQ"
                    If factionShqIsland(coreIsland) > 0 Then
                        If unitIslandCounter(factionShqIsland(coreIsland)) > 0 Then
                            factionShqIsland(coreIsland) = 0
                            ai.AddLog("Island #" & coreIsland.ToString & " SHQ wiped because already assigned.")
                        Else
                            unitIslandCounter(factionShqIsland(coreIsland)) = coreIsland
                            helpstring = data.UnitObj(factionShqIsland(coreIsland)).Name
                        End If
                    End If

                    ai.AddLog("Minimal Island = #" & coreIsland.ToString & ", Economy Level = 1, SHQ: " & helpstring)

                    islandNewSHQAllowed(coreIsland) = True
                End If

            End If

        Next

        ai.AddLog("")
        ai.AddLog("ABANDON some Islands?")

        Dim abandonSlots As Integer
        Dim islandAllUnitStr As Integer

        abandonSlots = 0

        islandAllUnitStr = 0

        For fnr = 1 To maxZone

            ' abandonSlots counts islands with neither friendly ground nor foreign-faction hexes.
            ' The summed iAll values give the per-island average below.
            If friendlyHexes(fnr) > 0 Or foreignFactionHexes(fnr) > 0 Then
            Else
                abandonSlots += 1
            End If

            found = iAll.FindData(fnr, 1)
            islandAllUnitStr = islandAllUnitStr + found

        Next

        ' Average over all islands, empty ones included. maxZone is at least 1 here because of the
        ' early exit.
        islandAllUnitStr = islandAllUnitStr / maxZone

        If SortLij.Counter > -1 Then

            For fnr = 1 To maxZone


                ' Both islandMustHaveNewSHQ and islandSHQNr are set here and set again in the
                ' final loop.
                islandMustHaveNewSHQ(fnr) = False

                islandSHQNr(fnr) = factionShqIsland(fnr)

                If friendlyHexes(fnr) > 0 AndAlso factionShqIsland(fnr) > 0 Then

                    hisNr = data.UnitObj(factionShqIsland(fnr)).Historical

                    storedLevel = data.HistoricalUnitObj(hisNr).GiveHisVarValue(1025001)
                    zoneWorker = data.HistoricalUnitObj(hisNr).GiveHisVarValue(1025003)


                    ' Only level-1 islands with an SHQ can be abandoned. canAbandon starts True,
                    ' and each check below can veto it.
                    If islandEconomicLevel(fnr) = 1 Then
                        'small islands are abandoned unless one of the checks below keeps them
                        canAbandon = True


                        zoneRegimeLoc = iFriendly.FindData(fnr, 1)
                        found = iAll.FindData(fnr, 1)

                        ' The vetoes are a friendly value under 85% of the all-sides value, more
                        ' than 1000 freefolk on the island, an all-sides value above 1.5 times the
                        ' average, more than 69 friendly civilians plus workers, enemy troops of
                        ' at least half the all-sides value, or any foreign-faction hex.
                        If zoneRegimeLoc < found * 0.85 Then
                            canAbandon = False
                        End If

                        zoneWorker = friendlyBaseFreefolk(fnr) + enemyBaseFreefolk(fnr)

                        If zoneWorker > 1000 Then
                            canAbandon = False
                        End If
                        If found > islandAllUnitStr * 1.5 Then
                            'do not abandon above average unit strength islands
                            canAbandon = False
                        End If

                        zoneWorker = friendlyBaseCivilian(fnr) + friendlyBaseWorker(fnr)
                        If zoneWorker > 69 Then
                            canAbandon = False
                        End If
                        ' 10 * found / 20 is half of found. Example: with found at 40, enemy power
                        ' of 20 or more keeps the island.
                        If enemyTroops(fnr) >= 10 * found / 20 Then
                            canAbandon = False
                        End If

                        If foreignFactionHexes(fnr) > 0 Then
                            canAbandon = False
                        End If

                        ' Min(1, maxZone * 0.2) is never above 1 and is above 0 for any maxZone of
                        ' 1 or more, so abandoning needs at least one island in abandonSlots.
                        ' Example: maxZone 3 gives 0.6, so 0 slots veto and 1 slot passes.
                        If abandonSlots < System.Math.Min(1, maxZone * 0.2) Then
                            canAbandon = False

                        End If

                        If canAbandon Then

                            ' The decision is written to the SHQ's historical variables 1025001
                            ' (level) and 1025003 (round). The final loop reads these to hold
                            ' levels between turns.
                            hisNr = data.UnitObj(factionShqIsland(fnr)).Historical
                            islandEconomicLevel(fnr) = -1

                            islandMustHaveNewSHQ(fnr) = False
                            islandNewSHQAllowed(fnr) = False

                            helpstring = "Island #" & fnr.ToString() & ": ABANDONING "



                            ai.AddLog(helpstring)

                            data.HistoricalUnitObj(hisNr).SetHisVarValue(1025001, islandEconomicLevel(fnr))
                            data.HistoricalUnitObj(hisNr).SetHisVarValue(1025003, data.Round)

                        End If

                    Else
                        ' An island whose start level was -1 and whose level is 0 or below stays
                        ' in abandon mode.
                        If islandEconomicLevel(fnr) <= 0 And islandStartEconomicLevel(fnr) = -1 Then
                            helpstring = "Island #" & fnr.ToString() & ": IS ALREADY IN ABANDON MODE "
                            islandEconomicLevel(fnr) = -1
                            islandMustHaveNewSHQ(fnr) = False
                            islandNewSHQAllowed(fnr) = False
                        End If
                    End If


                End If

            Next

        End If

        ai.AddLog("")
        ai.AddLog("")


        ai.AddLog("Island ECONOMIC LEVELS AND FINAL SHQ")


        ' The final pass reconciles each friendly island's level with what its SHQ remembers, sets
        ' mustHaveNewSHQ, and stores each island's abandon flag in the regime's key list.
        If SortLij.Counter > -1 Then

            For fnr = 1 To maxZone


                islandMustHaveNewSHQ(fnr) = False

                islandSHQNr(fnr) = factionShqIsland(fnr)

                If friendlyHexes(fnr) > 0 Then

                    If fnr = 20 Then
                        fnr = fnr
                    End If

                    helpstring = "Island #" & fnr.ToString & ": "

                    If factionShqIsland(fnr) > 0 Then


                        helpstring += "SHQ: " & data.UnitObj(factionShqIsland(fnr)).Name & ", "

                        hisNr = data.UnitObj(factionShqIsland(fnr)).Historical

                        storedLevel = data.HistoricalUnitObj(hisNr).GiveHisVarValue(1025001)
                        zoneWorker = data.HistoricalUnitObj(hisNr).GiveHisVarValue(1025003)


                        'BEGIN: historical value check
                        If islandEconomicLevel(fnr) >= 3 And factionShqIsland(SortLij.Id(0)) = factionShqIsland(fnr) And factionShqIsland(fnr) > -1 Then

                            ' The core island, at level 3 or above with the core island's SHQ,
                            ' stores its level and round on each run. If that SHQ unit stands on
                            ' another island, the core island must get a new SHQ.
                            data.HistoricalUnitObj(hisNr).SetHisVarValue(1025001, islandEconomicLevel(fnr))
                            data.HistoricalUnitObj(hisNr).SetHisVarValue(1025003, data.Round)

                            ' shqIsland is the island under the SHQ unit's hex.
                            shqIsland = iMap.Value(data.UnitObj(factionShqIsland(fnr)).X, data.UnitObj(factionShqIsland(fnr)).Y)
                            If shqIsland = fnr Then

                            Else
                                islandMustHaveNewSHQ(fnr) = True


                            End If


                        ElseIf islandEconomicLevel(fnr) >= 0 And islandEconomicLevel(fnr) <= 1 And factionShqIsland(SortLij.Id(0)) = factionShqIsland(fnr) Then

                            ' An island at level 0 or 1 that shares the core island's SHQ is fixed
                            ' at level 1 and must get its own SHQ.
                            islandEconomicLevel(fnr) = 1
                            islandMustHaveNewSHQ(fnr) = True

                        ElseIf storedLevel > islandEconomicLevel(fnr) And storedLevel > 1 And islandEconomicLevel(fnr) > -1 Then

                            ' Downgrade hold: a drop from a stored level above 1 is held back
                            ' until more than 4 rounds have passed since the stored round. A
                            ' stored round of 0 means nothing is stored yet, so the current level
                            ' is written at once. Example: stored 2 at round 10 and level 1 at
                            ' round 13 give a gap of 3, so the level stays 2. At round 15 the gap
                            ' is 5 and 1 is stored.
                            If zoneWorker < 1 Then
                                'if not yet set, set it to current
                                data.HistoricalUnitObj(hisNr).SetHisVarValue(1025001, islandEconomicLevel(fnr))
                                data.HistoricalUnitObj(hisNr).SetHisVarValue(1025003, data.Round)
                            Else
                                If data.Round - zoneWorker > 4 Then
                                    'last change is more than 4 turns ago
                                    data.HistoricalUnitObj(hisNr).SetHisVarValue(1025001, islandEconomicLevel(fnr))
                                    data.HistoricalUnitObj(hisNr).SetHisVarValue(1025003, data.Round)

                                Else
                                    'keep the historical level
                                    islandEconomicLevel(fnr) = storedLevel

                                End If
                            End If
                        ElseIf islandEconomicLevel(fnr) > storedLevel And storedLevel = -1 Then

                            ' The same hold applies when leaving abandon mode. A stored -1 keeps
                            ' the island abandoned until more than 4 rounds have passed.
                            If zoneWorker < 1 Then
                                'if not yet set, set it to current
                                data.HistoricalUnitObj(hisNr).SetHisVarValue(1025001, islandEconomicLevel(fnr))
                                data.HistoricalUnitObj(hisNr).SetHisVarValue(1025003, data.Round)
                            Else
                                If data.Round - zoneWorker > 4 Then
                                    'last change is more than 4 turns ago
                                    data.HistoricalUnitObj(hisNr).SetHisVarValue(1025001, islandEconomicLevel(fnr))
                                    data.HistoricalUnitObj(hisNr).SetHisVarValue(1025003, data.Round)

                                Else
                                    'keep the historical level
                                    islandEconomicLevel(fnr) = storedLevel

                                End If
                            End If

                        Else

                            ' Otherwise the higher of the stored and current levels is written
                            ' with the current round. Because this stamps the round on every run
                            ' without a drop, a later drop is held for more than 4 rounds from the
                            ' last such run.
                            hisValue = data.HistoricalUnitObj(hisNr).GiveHisVarValue(1025001)
                            data.HistoricalUnitObj(hisNr).SetHisVarValue(1025001, Math.Max(hisValue, islandEconomicLevel(fnr)))
                            data.HistoricalUnitObj(hisNr).SetHisVarValue(1025003, data.Round)

                        End If
                        'END: historical value check
                    Else
                        helpstring += "SHQ: None, "
                        ' A graded island with no SHQ must get one. A level of 0 or -1 does not
                        ' ask for one.
                        If islandEconomicLevel(fnr) > 0 Then
                            islandMustHaveNewSHQ(fnr) = True
                        End If
                    End If

                    ' Abandoned islands neither need nor may get a new SHQ, whatever was set
                    ' above.
                    If islandEconomicLevel(fnr) = -1 Then
                        islandMustHaveNewSHQ(fnr) = False
                        islandNewSHQAllowed(fnr) = False
                    End If

                    ' Stores the abandon flag that the abandon step reads on the next run: 0 for
                    ' level 0 or above, 1 for -1.
                    If islandEconomicLevel(fnr) >= 0 Then
                        data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "System_abandon_island" & fnr.ToString, 2, 0, False)
                    ElseIf islandEconomicLevel(fnr) = -1 Then
                        data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "System_abandon_island" & fnr.ToString, 2, 1, True)
                    End If
                    helpstring += "EconomicLevel: " & islandEconomicLevel(fnr).ToString() & ", " & "mustHaveNewSHQ=" & islandMustHaveNewSHQ(fnr).ToString() & "."


                    ai.AddLog(helpstring)
                End If

            Next
        End If

        ai.AddLog("")

        ai.WriteLog(logLabel)
        ai.WriteLog(logLabel)

    End Sub


End Class
