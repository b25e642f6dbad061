' Writes a diagnostic log for each round covering every active AI regime, and is run at the end of
' the AI routine. It first collects the slots of regimes that are active and AI-controlled. It
' then continues only in debug mode and only on the turn of the first such slot, so one log is
' produced per round. Before reading anything it switches off fog of war and shroud, forces debug
' mode, gives every hex full recon and sets rule variable 941 to 1. It then walks the regime,
' zone, asset, trader, model, OOB, tech, unit and item string lists, adding section after section
' to the AI log buffer, which is cleared first and written to a file named after the round.
Partial Public Class Shadow_Strategic_AI


#Region "Special Debug Logs"

    Sub SpecialDebugLogs()

        'Special Debug Log that will analyse stats from the whole game (needs to be called at the end of the Ai routine, in strategic_routine)

        Dim a As Integer
        Dim dipStatus As Integer
        Dim fowBackup As Boolean
        Dim shroudBackup As Boolean
        Dim i As Integer
        Dim TregimeID As Integer
        Dim ownerRegimeID As Integer
        Dim Fname As String
        Dim mapValue(,) As Integer
        ' Holds the slot indices of active AI regimes, not their ids; every section below loops
        ' over it, so a regime missing here appears nowhere in the log.
        Dim TregimeSlotList As New SimpleList
        Dim df As Integer = 0
        ' Keeps the earlier value of rule variable 941 so it can be put back once the log has been
        ' written.
        Dim savedRuleVar941 As Single

        Dim modelName As String
        Dim zaID As Integer

        Dim col As Integer
        Dim row As Integer
        Dim constrRounds As Integer
        Dim tempString As String
        Dim changeText As String
        Dim tregimeKeys As Integer
        Dim version As Integer
        Dim zoneLocIdx As Integer
        Dim NoDataYet As Boolean
        Dim Tstring As String
        Dim assetZoneID As Integer
        Dim zaID2 As Integer
        Dim assetDamage As Integer
        Dim tempValue As Integer
        Dim tradercredit As Integer
        Dim locZoneID As Integer
        Dim cityID As Integer

        Dim casualties As Integer
        Dim totalCas As Integer

        Dim aiIntentionValue As Integer
        Dim popHap As Integer
        Dim workerHap As Integer
        Dim popHung As Integer
        Dim workerHung As Integer
        Dim qol As Integer
        Dim assetStatus As Integer
        Dim pop As Integer
        Dim workers As Integer
        Dim freeFolks As Integer
        Dim pwr As Integer
        Dim RecrPowerWIP As Integer
        Dim Tstringlist As Integer
        Dim TunitFound As Integer
        Dim shqDisp As String
        Dim Tregime As Integer
        Dim tregime2 As Integer

        Dim Trank As Integer

        Dim aiBackup As Boolean
        Dim objectDataBackup() As Boolean

        Dim modelTypeID As Integer
        Dim FileTemp As String
        Dim modelSfType As Integer

        Dim assetTypeLevel As Integer

        ' Stays -1 until an active AI regime is found, then holds the lowest such slot, which
        ' gates the whole method and the item change column near the end.
        Dim firstAiSlot As Integer = -1
        Dim modelCap, modelTot As Integer
        Dim textModel As String
        Dim sfTypeID As Integer

        Dim HistoricalCas1 As Integer
        Dim HistoricalCas2 As Integer
        Dim strListID As Integer

        Dim zoneProvText As String
        Dim casMobX As Integer
        Dim lastProdPct As Integer


        'Write one log file for each Round
        'only play the game ONCE with special debug logs on, each round will generate (unless it crashes...), and then when playing the game Normally (in standard conditions)
        'you can compare, spot possible problems and work on "pre-infected data" ... eg unit that keep on dying, ...

        'for each AI, get stats of its zones and numbers, and eventuals interesting stats about War/Peace/AI intentions, etc ...

        Dim TregimeID2 As Integer

        'AI regimes: find how many are activated
        For TregimeID = df To data.RegimeCounter
            ' The regimes list is looked up by the regime's id, not its slot; only a value of
            ' exactly 1 counts as active, and text that does not start with a number reads as 0
            ' through Val.
            dipStatus = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(TregimeID).id, 1))
            If dipStatus = 1 Then
                If data.RegimeObj(TregimeID).AI = True Then
                    ' Slots are visited in ascending order, so the first hit is the lowest active
                    ' AI slot.
                    If firstAiSlot = -1 Then
                        'set STRAT AI to first AI only
                        firstAiSlot = TregimeID
                    End If
                    'add this faction(SLOT) to the AI factions list
                    TregimeSlotList.Add(TregimeID, 1)
                End If
            End If
        Next TregimeID


        'select ONLY FIRST TURN of the AI
        If ai.game.EventRelatedObj.Helper_IsDebug() = False Then Exit Sub
        ' firstAiSlot is the slot of the first active AI regime, so this passes once per round.
        ' With no active AI regime it stays -1, and the turn is compared against -1.
        If data.Turn <> firstAiSlot Then Exit Sub


        'SWITCH OFF ALL OPTIONS WHICH PREVENT FULL ANALYSIS (like new Fog of war)
        fowBackup = data.FOWOn
        ' Both early exits lie above this point, so once the fog, shroud and debug flags are saved
        ' here, the method reaches the lines at its end that put them back unless a call in
        ' between throws.
        shroudBackup = data.ShrowdOn
        aiBackup = ai.VAR_DEBUG_ON
        ' Forces debug mode on for the AI object while the log is built; aiBackup carries the
        ' previous value back after WriteLog.
        ai.VAR_DEBUG_ON = True

        data.FOWOn = False
        data.ShrowdOn = False


        'DEBUG tagging of ENNEMIES on AI detection list
        'create complete Recon data (as if the AI had a fully complete recon)
        TGame.ProcessingObj.SetInitialReconAndZOC(data.Turn)
        ' Runs after SetInitialReconAndZOC, so 9999 is the last MaxRecon written to each hex; the
        ' loops include MapWidth and MapHeight themselves as upper bounds.
        For col = 0 To data.MapObj(0).MapWidth
            For row = 0 To data.MapObj(0).MapHeight
                data.MapObj(0).HexObj(col, row).MaxRecon = 9999
            Next row
        Next col

        'make the AI detect everything at 100% (or not depending on actual conditions below)
        savedRuleVar941 = data.RuleVar(941)
        ' Changed only for the duration of this log; savedRuleVar941 restores the earlier value at
        ' the end.
        data.RuleVar(941) = 1

        ' Zero-pads the round so files sort by round: round 7 gives 0007_SpecialDebugLog, round 42
        ' gives 0042_SpecialDebugLog and round 123 gives 0123_SpecialDebugLog.
        If data.Round < 10 Then
            Fname = "000" + data.Round.ToString + "_SpecialDebugLog"
        Else
            If data.Round < 100 Then
                Fname = "00" + data.Round.ToString + "_SpecialDebugLog"
            Else
                Fname = "0" + data.Round.ToString + "_SpecialDebugLog"
            End If
        End If

        'clear LOG file
        ai.ClearLog()
        ' Clearing first makes the buffer hold only this round's lines when WriteLog saves it
        ' under the same name at the end.
        ai.AddLog("")
        ai.AddLog(Fname)
        ai.AddLog("")

        ReDim mapValue(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        'back up map original nations
        For col = 0 To data.MapObj(0).MapWidth
            For row = 0 To data.MapObj(0).MapHeight
                'save a copy of the existing map
                mapValue(col, row) = data.MapObj(0).HexObj(col, row).Regime
            Next row
        Next col


        If data.Round Mod 5 = 0 And data.Turn = firstAiSlot Then
            ReDim objectDataBackup(data.RegimeCounter)
            'back up AI status
            For TregimeID = 0 To data.RegimeCounter
                objectDataBackup(TregimeID) = data.RegimeObj(TregimeID).AI
                data.RegimeObj(TregimeID).AI = False
            Next TregimeID
            FileTemp = TGame.AppPath_SAVEGAMES + Fname + ".se1"

            'restore AI status
            For TregimeID = 0 To data.RegimeCounter
                data.RegimeObj(TregimeID).AI = objectDataBackup(TregimeID)
            Next TregimeID
        End If

        ' Regime summary: for each active AI regime, logs its key values, the population summed
        ' over its zones, its unit strength and its total casualties.
        ai.AddLog("--------------------------------- REGIME LEVEL STATS ----------------------------------------------------------")
        For i = 0 To TregimeSlotList.Counter
            'extract Tregime ID from AI slot
            Tregime = TregimeSlotList.Id(i)
            ' Regime, zone and diplomacy lists are keyed by this id, while unit ownership, the
            ' casualty list and RegimeRel use the slot in Tregime; swapping the two would match
            ' the wrong rows.
            tregimeKeys = data.RegimeObj(Tregime).id

            ai.AddLog(data.RegimeObj(Tregime).Name + " (slot " + Tregime.ToString + ") ---------------------------")
            'Regime level : Victoryscore, Credits, 
            casualties = Val(data.StringListObj(slotRegimeKeys).GetData2(0, tregimeKeys, 1, "victoryScore", 2))
            ai.AddLog("Victory Score = " + casualties.ToString)
            casualties = Val(data.StringListObj(slotRegimeKeys).GetData2(0, tregimeKeys, 1, "credits", 2))
            ai.AddLog("Credits = " + casualties.ToString)

            'Zone level : Pop, Worker, Freefolk
            pop = 0
            workers = 0
            freeFolks = 0
            pwr = 0
            RecrPowerWIP = 0

            ' Column 8 of a zone row is the owner's regime id and column 0 the zone id; pop,
            ' worker and freeFolk are summed over every zone the regime owns.
            For a = 0 To data.StringListObj(slotZones).Length
                ownerRegimeID = Val(data.StringListObj(slotZones).Data(a, 8))
                'search linked zones
                If ownerRegimeID = tregimeKeys Then
                    locZoneID = Val(data.StringListObj(slotZones).Data(a, 0))
                    pop = pop + Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "pop", 2))
                    workers = workers + Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "worker", 2))
                    freeFolks = freeFolks + Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "freeFolk", 2))
                End If
            Next a
            For zaID = 0 To data.UnitCounter
                ' Counts only units with PreDef -1 that belong to this slot and have a historical
                ' entry; the Historical > -1 test also keeps the HistoricalUnitObj lookup in
                ' range.
                If data.UnitObj(zaID).PreDef = -1 And data.UnitObj(zaID).Regime = Tregime And data.UnitObj(zaID).Historical > -1 Then
                    'sum up data for recruits and displayed value of Experience
                    If data.HistoricalUnitObj(data.UnitObj(zaID).Historical).Type = 8 Then
                        ' Units whose historical entry has type 8 are the ones listed as SHQ
                        ' further down; for them the weight of item 9 in their item list is added
                        ' to the recruits figure.
                        RecrPowerWIP = RecrPowerWIP + data.UnitObj(zaID).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                    End If
                    ' The power points of every counted unit, SHQs included, make up the Soldiers
                    ' figure.
                    pwr = pwr + TGame.HandyFunctionsObj.GetPowerPtsAbsolute(zaID, False, True)
                End If
            Next zaID
            ai.AddLog("Pop = " + pop.ToString + ", Worker = " + workers.ToString + ", FreeFolk= " + freeFolks.ToString)
            ai.AddLog("Soldiers = " + pwr.ToString + ", Recruits = " + RecrPowerWIP.ToString)
            ' Recruits are left out of the total: Pop 1000, Worker 200, FreeFolk 50 and Soldiers
            ' 300 log a Total Manpower of 1550.
            ai.AddLog("Total Manpower = " + (pop + workers + freeFolks + pwr).ToString)

            'get last calculation of casualties (through the game, by faction, not regime - but same)
            Tstringlist = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 292, 0, 0))
            totalCas = 0
            ' The loop reuses casualties as a row index; a row counts when column 1 equals the
            ' slot, column 0 is "Key" and column 2 is "Casualties", and its column 4 is added to
            ' the total.
            For casualties = 0 To TGame.Data.StringListObj(Tstringlist).Length
                If CInt(Val(TGame.Data.StringListObj(Tstringlist).Data(casualties, 1))) = Tregime Then
                    If TGame.Data.StringListObj(Tstringlist).Data(casualties, 0) = "Key" Then
                        If TGame.Data.StringListObj(Tstringlist).Data(casualties, 2) = "Casualties" Then
                            HistoricalCas1 = Val(TGame.Data.StringListObj(Tstringlist).Data(casualties, 3))
                            HistoricalCas2 = Val(TGame.Data.StringListObj(Tstringlist).Data(casualties, 4))
                            totalCas = totalCas + HistoricalCas2
                        End If
                    End If
                End If
            Next casualties
            ' The Double quotient is rounded back into an Integer with round-half-to-even, so
            ' 12345 logs as 123, 250 as 2 and 350 as 4.
            totalCas = totalCas / 100
            ai.AddLog("Total Casualties = " + totalCas.ToString)

        Next i
        ai.AddLog("")

        ' Same header text, but this pass lists the values each AI regime holds towards every
        ' other regime.
        ai.AddLog("--------------------------------- REGIME LEVEL STATS ----------------------------------------------------------")
        For i = 0 To TregimeSlotList.Counter
            'extract Tregime ID from AI slot
            Tregime = TregimeSlotList.Id(i)
            tregimeKeys = data.RegimeObj(Tregime).id

            ai.AddLog(data.RegimeObj(Tregime).Name + " (slot " + Tregime.ToString + ") ---------------------------")

            ' Counterparts start at slot 1, so slot 0 never appears as the other side of a pair,
            ' and the regime itself is skipped.
            For TregimeID2 = 1 To data.RegimeCounter
                If Tregime <> TregimeID2 Then
                    ' aiIntentionValue, casualties and Trank only hold the four pair values for the log
                    ' line below.
                    aiIntentionValue = Val(data.StringListObj(slotRegRegKeys).GetData3(0, tregimeKeys, 1, data.RegimeObj(TregimeID2).id, 2, "aiIntention", 3))
                    ' Each pair value is read with this regime's id, the other regime's id and the
                    ' key name.
                    tempValue = Val(data.StringListObj(slotRegRegKeys).GetData3(0, tregimeKeys, 1, data.RegimeObj(TregimeID2).id, 2, "relation", 3))
                    casualties = Val(data.StringListObj(slotRegRegKeys).GetData3(0, tregimeKeys, 1, data.RegimeObj(TregimeID2).id, 2, "dipRel", 3))
                    Trank = Val(data.StringListObj(slotRegRegKeys).GetData3(0, tregimeKeys, 1, data.RegimeObj(TregimeID2).id, 2, "dipPact", 3))

                    ' Peace is read from RegimeRel by the other regime's slot, not from the string
                    ' list.
                    ai.AddLog("Relation with " + data.RegimeObj(TregimeID2).Name + " = " + tempValue.ToString + ". Intention = " + aiIntentionValue.ToString + ". dipRel = " + casualties.ToString + ", dipPact = " + Trank.ToString + ", Peace = " + data.RegimeObj(Tregime).RegimeRel(TregimeID2).ToString)
                End If
            Next TregimeID2

        Next i

        ai.AddLog("")
        ai.AddLog("--------------------------------- ZONE LEVEL STATS ----------------------------------------------------------")
        ' One line per zone owned by each AI regime; NoDataYet prints the regime header once, on
        ' its first owned zone, so a regime without zones gets no header.
        For i = 0 To TregimeSlotList.Counter
            'extract Tregime ID from AI slot
            Tregime = TregimeSlotList.Id(i)
            tregimeKeys = data.RegimeObj(Tregime).id

            NoDataYet = False
            For a = 0 To data.StringListObj(slotZones).Length
                ownerRegimeID = Val(data.StringListObj(slotZones).Data(a, 8))
                ' Column 6 holds a location id; a value of 0 or below means the zone has none and
                ' the text stays "No loc".
                zoneLocIdx = Val(data.StringListObj(slotZones).Data(a, 6))
                'search linked zones
                If ownerRegimeID = tregimeKeys Then
                    If NoDataYet = False Then
                        ai.AddLog(data.RegimeObj(Tregime).Name + " ---------------------------")
                        NoDataYet = True
                    End If

                    shqDisp = "No loc"
                    If zoneLocIdx > 0 Then
                        ' Turns the location id into an index into LocObj; -1 means no location
                        ' with that id exists any longer.
                        zoneLocIdx = TGame.HandyFunctionsObj.GetLocationByID(zoneLocIdx)
                        If zoneLocIdx > -1 Then
                            'found its placeholder slot ID !!!
                            TunitFound = data.LocObj(zoneLocIdx).HQ
                            ' The location's HQ field is a unit index, and -1 shows as "No Hq".
                            If TunitFound > -1 Then shqDisp = data.UnitObj(TunitFound).Name Else shqDisp = "No Hq"
                        Else
                            'location does not exist any longer
                            shqDisp = "No loc"
                        End If
                    End If

                    locZoneID = Val(data.StringListObj(slotZones).Data(a, 0))
                    ' Column 7 of the zone row is logged as text straight after the zone number.
                    tempString = data.StringListObj(slotZones).Data(a, 7)
                    ' casMobX and casualties are only holders here, for the zone's pop and its
                    ' privateCreditsGrowth key.
                    casMobX = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "pop", 2))
                    workers = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "worker", 2))
                    popHap = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "popHapiness", 2))
                    workerHap = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "workerHapiness", 2))
                    popHung = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "popHunger", 2))
                    workerHung = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "workerHunger", 2))
                    qol = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "qol", 2))
                    casualties = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "privateCreditsGrowth", 2))
                    cityID = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "city", 2))

                    ai.AddLog("Zone #" + locZoneID.ToString + ", " + tempString + ". SHQ = " + shqDisp + ". City = " + cityID.ToString + ". Pop = " + casMobX.ToString + ". Worker = " + workers.ToString + ".  PopHapiness = " + popHap.ToString + ". WorkerHapiness = " + workerHap.ToString + ".  PopHunger = " + popHung.ToString + ". WorkerHunger = " + workerHung.ToString + ". Qol = " + qol.ToString + ". PrivateCreditsGrowth = " + casualties.ToString)

                End If
            Next a
        Next i


        ai.AddLog("")
        ai.AddLog("--------------------------------- ZONE ASSETS ----------------------------------------------------------")
        ' For each owned zone, scans the whole asset list and logs every row whose column 0
        ' matches the zone id, so the work grows with zones times assets.
        For i = 0 To TregimeSlotList.Counter
            'extract Tregime ID from AI slot
            Tregime = TregimeSlotList.Id(i)
            tregimeKeys = data.RegimeObj(Tregime).id

            NoDataYet = False
            For a = 0 To data.StringListObj(slotZones).Length
                ownerRegimeID = Val(data.StringListObj(slotZones).Data(a, 8))
                'search linked zones
                If ownerRegimeID = tregimeKeys Then
                    If NoDataYet = False Then
                        ai.AddLog(data.RegimeObj(Tregime).Name + " ---------------------------")
                        NoDataYet = True
                    End If
                    zaID = Val(data.StringListObj(slotZones).Data(a, 0))
                    zoneProvText = data.StringListObj(slotZones).Data(a, 7)
                    ai.AddLog("-------- Zone #" + zaID.ToString + ", " + zoneProvText + " -------")

                    For ii = 0 To data.StringListObj(slotAssets).Length
                        assetZoneID = Val(data.StringListObj(slotAssets).Data(ii, 0))
                        If assetZoneID = zaID Then
                            zaID2 = Val(data.StringListObj(slotAssets).Data(ii, 1))
                            ' Column 1 of the asset row is the asset type id; the asset type list
                            ' gives its level from column 2 and its name from column 1.
                            assetTypeLevel = Val(data.StringListObj(slotAssetTypes).GetData(0, zaID2, 2))

                            ' Status, damage, construction rounds and last production percent come
                            ' from asset columns 5, 6, 7 and 11.
                            assetStatus = Val(data.StringListObj(slotAssets).Data(ii, 5))
                            assetDamage = Val(data.StringListObj(slotAssets).Data(ii, 6))
                            lastProdPct = Val(data.StringListObj(slotAssets).Data(ii, 11))
                            constrRounds = Val(data.StringListObj(slotAssets).Data(ii, 7))

                            Tstring = data.StringListObj(slotAssetTypes).GetData(0, zaID2, 1)

                            ' Builds one label per asset: type X at level 2, 3 construction
                            ' rounds, status -1, 40 percent and damage 5 give "CONSTR ROUNDS 3 : X
                            ' [lvl2]  MOTBALLED, last PROD% = 40%, dam: 5"; other statuses add no
                            ' word, and zero damage is left out.
                            modelName = Tstring + " [lvl" + assetTypeLevel.ToString + "] "
                            If constrRounds > 0 Then modelName = "CONSTR ROUNDS " + constrRounds.ToString + " : " + modelName
                            If assetStatus = -1 Then modelName = modelName + " MOTBALLED"
                            If assetStatus = -2 Then modelName = modelName + " CLOSED"
                            modelName = modelName + ", last PROD% = " + lastProdPct.ToString + "%"
                            If assetDamage > 0 Then modelName = modelName + ", dam: " + assetDamage.ToString
                            ai.AddLog(modelName)
                        End If
                    Next ii

                End If
            Next a
        Next i


        ai.AddLog("")
        ai.AddLog("--------------------------------- ZONE KEYS : FREEFOLK ----------------------------------------------------------")
        ' Unlike the sections around it, this one lists the freeFolk key of every zone in the
        ' list, whatever its owner, including zones not held by AI regimes.
        For a = 0 To data.StringListObj(slotZones).Length
            ownerRegimeID = Val(data.StringListObj(slotZones).Data(a, 8))
            locZoneID = Val(data.StringListObj(slotZones).Data(a, 0))
            zoneProvText = data.StringListObj(slotZones).Data(a, 7)
            casMobX = Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "freeFolk", 2))
            ai.AddLog("Zone #" + locZoneID.ToString + ", " + zoneProvText + ". FreeFolk = " + casMobX.ToString)
        Next a

        ai.AddLog("")

        ' Two passes over the same trader data: pass 1 lists the zones each AI regime owns and
        ' pass 2 every zone it does not own, so each zone appears once per AI regime, in one pass
        ' or the other.
        For p = 1 To 2
            If p = 1 Then ai.AddLog("--------------------------------- ZONE TRADERS ----------------------------------------------------------")
            If p = 2 Then ai.AddLog("--------------------------------- OTHER TRADERS ----------------------------------------------------------")
            For i = 0 To TregimeSlotList.Counter
                'extract Tregime ID from AI slot
                Tregime = TregimeSlotList.Id(i)
                tregimeKeys = data.RegimeObj(Tregime).id
                NoDataYet = False
                'zones
                For a = 0 To data.StringListObj(slotZones).Length
                    ownerRegimeID = Val(data.StringListObj(slotZones).Data(a, 8))

                    If (p = 1 And ownerRegimeID = tregimeKeys) Or (p = 2 And ownerRegimeID <> tregimeKeys) Then
                        If NoDataYet = False Then
                            ai.AddLog(data.RegimeObj(Tregime).Name + " ---------------------------")
                            NoDataYet = True
                        End If
                        locZoneID = Val(data.StringListObj(slotZones).Data(a, 0))
                        zoneProvText = data.StringListObj(slotZones).Data(a, 7)
                        ' The trader-zones list maps the zone id to a trader id, held in casMobX;
                        ' credits come from the traders list by that id.
                        casMobX = Val(data.StringListObj(slotTraderZones).GetData(0, locZoneID, 1))
                        tradercredit = Val(data.StringListObj(slotTraders).GetData(0, casMobX, 1))
                        ' Each stock figure is the sum of two columns of the trader item row for
                        ' one item id; the log line labels item 7 as Food, 2 as Metal, 1 as Oil
                        ' and 5 as Water, and the happiness and hunger variables only carry these
                        ' sums.
                        popHap = Val(data.StringListObj(slotTraderItems).GetData2(0, casMobX, 1, 7, 2))
                        popHap = popHap + Val(data.StringListObj(slotTraderItems).GetData2(0, casMobX, 1, 7, 3))
                        workerHap = Val(data.StringListObj(slotTraderItems).GetData2(0, casMobX, 1, 2, 2))
                        workerHap = workerHap + Val(data.StringListObj(slotTraderItems).GetData2(0, casMobX, 1, 2, 3))
                        popHung = Val(data.StringListObj(slotTraderItems).GetData2(0, casMobX, 1, 1, 2))
                        popHung = popHung + Val(data.StringListObj(slotTraderItems).GetData2(0, casMobX, 1, 1, 3))
                        workerHung = Val(data.StringListObj(slotTraderItems).GetData2(0, casMobX, 1, 5, 2))
                        workerHung = workerHung + Val(data.StringListObj(slotTraderItems).GetData2(0, casMobX, 1, 5, 3))
                        ai.AddLog("Zone #" + locZoneID.ToString + ", " + zoneProvText + ". TraderID = " + casMobX.ToString + ". Credits= " + tradercredit.ToString + ". Food = " + popHap.ToString + ".  Metal = " + workerHap.ToString + ".Oil = " + popHung.ToString + ".  Water = " + workerHung.ToString)
                    End If
                Next a
            Next i

            ai.AddLog("")
        Next p


        ai.AddLog("--------------------------------- MODEL STATS ----------------------------------------------------------")
        'display models available by regime, with their reinforcement type
        For i = 0 To TregimeSlotList.Counter
            'extract Tregime ID from AI slot
            Tregime = TregimeSlotList.Id(i)
            tregimeKeys = data.RegimeObj(Tregime).id

            NoDataYet = False
            For a = 0 To data.StringListObj(slotRegimeModels).Length
                tregime2 = Val(data.StringListObj(slotRegimeModels).Data(a, 2))
                If tregime2 = tregimeKeys Then
                    If NoDataYet = False Then
                        ai.AddLog(data.RegimeObj(Tregime).Name + " ---------------------------")
                        NoDataYet = True
                    End If
                    locZoneID = Val(data.StringListObj(slotRegimeModels).Data(a, 0))
                    modelTypeID = Val(data.StringListObj(slotRegimeModels).Data(a, 1))
                    version = Val(data.StringListObj(slotRegimeModels).Data(a, 4))
                    modelCap = Val(data.StringListObj(slotRegimeModels).Data(a, 7))
                    modelTot = Val(data.StringListObj(slotRegimeModels).Data(a, 8))

                    textModel = data.StringListObj(slotRegimeModels).Data(a, 3)
                    ' The model type's name comes from column 1 of the model type list, looked up
                    ' by the type id in column 1 of the model row.
                    tempString = data.StringListObj(slotModelTypes).GetData(0, modelTypeID, 1)
                    sfTypeID = Val(data.StringListObj(slotRegimeModels).Data(a, 5))

                    ' The model row stores an SF type ID, which is turned into an index before
                    ' SFTypeObj is read. Only an index of 0 or above is used to look up the
                    ' reinforcement name; below 0 prints "?".
                    modelSfType = TGame.HandyFunctionsObj.GetSFTypeByID(sfTypeID)
                    ' Qty is the result of Checksftypeinarea with -1 for its first two arguments
                    ' and this slot, and it is logged even when the index is -1.
                    zaID2 = TGame.EventRelatedObj.Checksftypeinarea(-1, -1, modelSfType, Tregime)
                    If modelSfType > -1 Then
                        ai.AddLog("Model #" + locZoneID.ToString + ", " + textModel + " (" + tempString + "). Version = " + version.ToString + ". Res = " + modelCap.ToString + "/" + modelTot.ToString + ". ReinfTyp = " + TGame.Data.ReinfName(TGame.Data.SFTypeObj(modelSfType).ReinforcementType) + "  Qty = " + zaID2.ToString)
                    Else
                        ai.AddLog("Model #" + locZoneID.ToString + ", " + textModel + " (" + tempString + "). Version = " + version.ToString + ". Res = " + modelCap.ToString + "/" + modelTot.ToString + ". ReinfTyp = ?  Qty = " + zaID2.ToString)
                    End If
                End If
            Next a

        Next i
        ai.AddLog("")

        ai.AddLog("--------------------------------- OOB STATS ----------------------------------------------------------")
        ' Lists rows whose column 1 is the regime id; column 0 is the OOB type id, named through
        ' the OOB type list, and columns 5 and 6 are logged as Res.
        For i = 0 To TregimeSlotList.Counter
            'extract Tregime ID from AI slot
            Tregime = TregimeSlotList.Id(i)
            tregimeKeys = data.RegimeObj(Tregime).id

            NoDataYet = False
            For a = 0 To data.StringListObj(slotRegimeOobs).Length
                tregime2 = Val(data.StringListObj(slotRegimeOobs).Data(a, 1))
                If tregime2 = tregimeKeys Then
                    If NoDataYet = False Then
                        ai.AddLog(data.RegimeObj(Tregime).Name + " ---------------------------")
                        NoDataYet = True
                    End If
                    zaID = Val(data.StringListObj(slotRegimeOobs).Data(a, 0))
                    sfTypeID = Val(data.StringListObj(slotRegimeOobs).Data(a, 5))
                    zaID2 = Val(data.StringListObj(slotRegimeOobs).Data(a, 6))
                    tempString = data.StringListObj(slotOobTypes).GetData(0, zaID, 1)
                    ai.AddLog("OobType #" + zaID.ToString + ", " + tempString + ". Res = " + sfTypeID.ToString + "/" + zaID2.ToString)
                End If
            Next a

        Next i
        ai.AddLog("")

        ai.AddLog("--------------------------------- TECH STATS ----------------------------------------------------------")
        For i = 0 To TregimeSlotList.Counter
            'extract Tregime ID from AI slot
            Tregime = TregimeSlotList.Id(i)
            tregimeKeys = data.RegimeObj(Tregime).id

            NoDataYet = False
            ' Tech rows match on column 1; column 0 is the tech id and column 2 its level, and
            ' levels of 0 or below are left out.
            For a = 0 To data.StringListObj(slotRegimeTech).Length
                tregime2 = Val(data.StringListObj(slotRegimeTech).Data(a, 1))
                If tregime2 = tregimeKeys Then
                    If NoDataYet = False Then
                        ai.AddLog(data.RegimeObj(Tregime).Name + " ---------------------------")
                        NoDataYet = True
                    End If
                    zaID = Val(data.StringListObj(slotRegimeTech).Data(a, 0))
                    sfTypeID = Val(data.StringListObj(slotRegimeTech).Data(a, 2))
                    If sfTypeID > 0 Then
                        tempString = data.StringListObj(slotTechType).GetData(0, zaID, 1)
                        ai.AddLog("Tech #" + zaID.ToString + ", " + tempString + ". Level = " + sfTypeID.ToString)
                    End If
                End If
            Next a

        Next i

        ai.AddLog("")

        ai.AddLog("--------------------------------- UNITS ----------------------------------------------------------")
        ' For each SHQ of the regime, which is a unit whose historical type is 8, lists the units
        ' whose HQ is that SHQ and, for those that are HQs themselves, one more level of units
        ' under them; deeper levels are not printed. Each level rescans all units, so the work
        ' grows with the cube of UnitCounter.
        For i = 0 To TregimeSlotList.Counter
            'extract Tregime ID from AI slot
            Tregime = TregimeSlotList.Id(i)
            tregimeKeys = data.RegimeObj(Tregime).id

            NoDataYet = False
            For a = 0 To data.UnitCounter
                If data.UnitObj(a).PreDef = -1 And data.UnitObj(a).Regime = Tregime And data.UnitObj(a).Historical > -1 Then
                    locZoneID = data.UnitObj(a).Historical
                    If data.HistoricalUnitObj(locZoneID).Type = 8 Then
                        If NoDataYet = False Then
                            ai.AddLog(data.RegimeObj(Tregime).Name + " ---------------------------")
                            NoDataYet = True
                        End If
                        ai.AddLog("SHQ: " + data.UnitObj(a).Name + ". Rdn = " + (TGame.HandyFunctionsObj.GetAverageRdn(a)).ToString + ". Power = " + (TGame.HandyFunctionsObj.GetPowerPtsAbsolute(a, False, True)).ToString)

                        For b = 0 To data.UnitCounter
                            If data.UnitObj(b).PreDef = -1 And data.UnitObj(b).Regime = Tregime And data.UnitObj(b).Historical > -1 Then

                                locZoneID = data.UnitObj(b).Historical
                                ' Historical variable 1 is used as the OOB type id for the name
                                ' lookup, and variable 81 is logged as hunger.
                                popHung = data.HistoricalUnitObj(locZoneID).GiveHisVarValue(1)
                                workerHung = data.HistoricalUnitObj(locZoneID).GiveHisVarValue(81)

                                modelName = data.StringListObj(slotOobTypes).GetData(0, popHung, 1)

                                ' HQ holds the superior's unit index, so it is compared with the
                                ' loop index a, not with an id.
                                If data.UnitObj(b).HQ = a Then
                                    If data.UnitObj(b).IsHQ = True Then
                                        ai.AddLog(".... HQ: " + data.UnitObj(b).Name + ". OobType = " + modelName + ". Rdn = " + (TGame.HandyFunctionsObj.GetAverageRdn(b)).ToString + ". Power = " + (TGame.HandyFunctionsObj.GetPowerPtsAbsolute(b, False, True)).ToString)
                                        'same loop for attachments of the HQ
                                        For Trank = 0 To data.UnitCounter
                                            If data.UnitObj(Trank).PreDef = -1 And data.UnitObj(Trank).Regime = Tregime And data.UnitObj(Trank).Historical > -1 Then
                                                locZoneID = data.UnitObj(Trank).Historical
                                                popHung = data.HistoricalUnitObj(locZoneID).GiveHisVarValue(1)
                                                workerHung = data.HistoricalUnitObj(locZoneID).GiveHisVarValue(81)

                                                modelName = data.StringListObj(slotOobTypes).GetData(0, popHung, 1)

                                                ' Same filter and lookups as the level above, one
                                                ' level down: units whose HQ is the HQ unit b.
                                                If data.UnitObj(Trank).HQ = b Then
                                                    ai.AddLog("............ Unit: " + data.UnitObj(Trank).Name + ". OobType = " + modelName + ". Rdn = " + (TGame.HandyFunctionsObj.GetAverageRdn(Trank)).ToString + ". Power = " + (TGame.HandyFunctionsObj.GetPowerPtsAbsolute(Trank, False, True)).ToString + ", hunger = " + workerHung.ToString)
                                                End If
                                            End If
                                        Next Trank
                                    Else

                                        ' Units under the SHQ that are not HQs are printed at the
                                        ' middle indent with their own hunger value.
                                        ai.AddLog(".... Unit: " + data.UnitObj(b).Name + ". OobType = " + modelName + ". Rdn = " + (TGame.HandyFunctionsObj.GetAverageRdn(b)).ToString + ". Power = " + (TGame.HandyFunctionsObj.GetPowerPtsAbsolute(b, False, True)).ToString + ", hunger = " + workerHung.ToString)

                                    End If
                                End If
                            End If
                        Next b
                    End If
                End If
            Next a

        Next i

        ai.AddLog("")

        'SHQ ITEMS
        strListID = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 273, 0, 0))

        ai.AddLog("--------------------------------- SHQ ITEMS ----------------------------------------------------------")
        For i = 0 To TregimeSlotList.Counter
            'extract Tregime ID from AI slot
            Tregime = TregimeSlotList.Id(i)
            tregimeKeys = data.RegimeObj(Tregime).id

            NoDataYet = False
            For B = 0 To data.UnitCounter
                If data.UnitObj(B).PreDef = -1 And data.UnitObj(B).Regime = Tregime And data.UnitObj(B).Historical > -1 Then
                    locZoneID = data.UnitObj(B).Historical
                    If data.HistoricalUnitObj(locZoneID).Type = 8 Then
                        If NoDataYet = False Then
                            ai.AddLog(data.RegimeObj(Tregime).Name + " ---------------------------")
                            NoDataYet = True
                        End If
                        ai.AddLog("SHQ: " + data.UnitObj(B).Name)
                        ' Walks the SHQ's item list by position; only items with a positive
                        ' weight, logged as the quantity, are printed, named through the item type
                        ' list.
                        For a = 0 To data.UnitObj(B).items.list.Counter
                            locZoneID = data.UnitObj(B).items.list.Id(a)
                            popHung = data.UnitObj(B).items.list.Weight(a)
                            If popHung > 0 Then
                                tempString = data.StringListObj(slotItemType).GetData(0, locZoneID, 1)
                                changeText = ""
                                ' The change column appears only from round 2 on and only for the
                                ' first AI slot; the stored count is looked up by the SHQ's
                                ' historical ID and the item id, so 120 now against 100 stored
                                ' shows " (+20)", 80 shows " (-20)" and equal counts show " (0)".
                                If data.Round > 1 And Tregime = firstAiSlot Then
                                    workerHung = Val(data.StringListObj(strListID).GetData2(0, data.HistoricalUnitObj(data.UnitObj(B).Historical).ID, 2, locZoneID, 3))
                                    workerHung = popHung - workerHung
                                    If workerHung > 0 Then changeText = "+" + workerHung.ToString Else changeText = "" + workerHung.ToString
                                    changeText = " (" + changeText + ")"
                                End If

                                ai.AddLog(popHung.ToString + " " + tempString + changeText)
                            End If
                        Next a

                    End If
                End If
            Next B
        Next i

        ai.AddLog("")

        ' Saves the buffer built since ClearLog under the round-based name.
        ai.WriteLog(Fname)

        ' Puts back the rule variable and the fog, shroud and debug flags as they were before the
        ' log.
        data.RuleVar(941) = savedRuleVar941

        data.FOWOn = fowBackup
        data.ShrowdOn = shroudBackup
        ai.VAR_DEBUG_ON = aiBackup



    End Sub

#End Region


End Class
