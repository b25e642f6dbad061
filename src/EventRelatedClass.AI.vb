' The event-engine members the strategic AI calls. The game's event and logic engine itself is not
' part of the program: the members that would run it do the plainest thing their callers need.
Partial Public Class EventRelatedClass

    ' A string list by library name and library id, e.g. ("SE_Data", 148) = the assets list.
    Private Function GameList(ByVal libName As String, ByVal libId As Integer) As StringListClass
        Return game.Data.StringListObj(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, libId, 0, 0)))
    End Function

    ' A list the strategic AI on turn found by its own slot field (no file gives these lists an id).
    Private Function AiList(ByVal slot As Integer) As StringListClass
        Return game.Data.StringListObj(slot)
    End Function

    ' The value of a UDS input the caller set before the action (0 when not set).
    Private Function UdsInput(ByVal key As String) As Integer
        For Each entry In game.EditObj.UDSInputList
            If entry.Key = key Then Return CInt(Val(entry.Value))
        Next
        Return 0
    End Function

    '---- events and logic strings ----

    ' The scenario holds no events, so every lookup gives -1, which the callers treat as "no event".
    Public Function CheckGetEventByLib(ByVal libName As String, ByVal libEventId As Integer, ByVal unused1 As Integer, ByVal unused2 As Integer) As Integer
        Return -1
    End Function

    ' Runs an event: there are none (see CheckGetEventByLib), so nothing runs.
    Public Sub DoCheckSpecificEvent(ByVal eventId As Integer, ByVal value1 As Integer, ByVal x As Integer, ByVal y As Integer, ByVal unit As Integer, ByVal value2 As Integer, ByVal value3 As Integer, ByVal value4 As Integer, ByVal value5 As Integer, ByVal flag As Boolean)
    End Sub

    ' The only exec the AI runs is 346 with (18, zone id, asset type, 0), "change airbase assets", for
    ' a zone whose city it has found to hold none of that family: the zone's city hex gets that asset.
    Public Sub DoExec(ByVal eventId As Integer, ByVal execType As Integer, ByVal value1 As String, ByVal zoneId As String, ByVal assetType As String, ByVal value4 As String, ByVal value5 As String)
        Dim loc As Integer = game.HandyFunctionsObj.GetLocationByID(CInt(Val(GameList("SE_Data", 123).GetData(0, zoneId, 6))))
        Helper_AddAsset(CInt(Val(zoneId)), game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y, CInt(Val(assetType)), False)
    End Sub

    ' Sets key = value in the key list (rows key, value) with this list ID.
    Public Sub ExecKey(ByVal listId As Integer, ByVal key As String, ByVal value As String, ByVal unused1 As String, ByVal unused2 As String)
        game.Data.StringListObj(game.HandyFunctionsObj.GetStringListByID(listId)).SetData(0, key, 1, value, True)
    End Sub

    ' Logic strings are not evaluated: a plain number gives that number, anything else passes (1),
    ' as the callers treat an empty logic string.
    Public Function CheckLogicStringStart(ByVal flagsListId As Integer, ByVal instructionsListId As Integer, ByVal logic As String, ByVal unused As Integer, ByVal unusedObject As Object) As Integer
        If IsNumeric(logic) Then Return CInt(Val(logic))
        Return 1
    End Function

    ' Logic strings that set values are not run: nothing changes.
    Public Sub ExecSetLogic(ByVal flagsListId As Integer, ByVal instructionsListId As Integer, ByVal logic As String, ByVal unused As Integer, ByVal unusedText As String)
    End Sub

    ' Clears the UDS inputs, so none carries over to the next action.
    Public Sub IO_AddClear()
        game.EditObj.UDSClearInput()
    End Sub

    '---- assets (SE_Data 148: zone, type, level, x, y, _, damage, _, blocked, asset id) ----

    ' Level within an asset family: types first..first+8 (airbases 551-559), level = place in the family; 0 = none on the hex.
    Public Function CheckHardcoded_AssetFamilyLevel(ByVal zoneId As Integer, ByVal firstType As Integer, ByVal x As Integer, ByVal y As Integer, ByVal unused As Boolean) As Integer
        Dim row As Integer = FamilyAssetRow(firstType, x, y)
        If row = -1 Then Return 0
        Return CInt(Val(GameList("SE_Data", 148).Data(row, 1))) - firstType + 1
    End Function

    Private Function FamilyAssetRow(ByVal firstType As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        Dim assets As StringListClass = GameList("SE_Data", 148)
        For r = 0 To assets.Length
            Dim assetType As Integer = CInt(Val(assets.Data(r, 1)))
            If assetType >= firstType AndAlso assetType <= firstType + 8 AndAlso CInt(Val(assets.Data(r, 3))) = x AndAlso CInt(Val(assets.Data(r, 4))) = y Then Return r
        Next
        Return -1
    End Function

    ' The family asset on the hex goes one type up, at most to the family's 9th level.
    Public Sub ExecHardcoded_AssetIncreaseLevel(ByVal zoneId As Integer, ByVal firstType As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim assets As StringListClass = GameList("SE_Data", 148)
        Dim row As Integer = FamilyAssetRow(firstType, x, y)
        If row > -1 Then assets.Data(row, 1) = Math.Min(firstType + 8, CInt(Val(assets.Data(row, 1))) + 1).ToString
    End Sub

    ' The family asset on the hex goes levels down; below level 1 its row is removed.
    Public Sub ExecHardcoded_AssetDecreaseLevel(ByVal zoneId As Integer, ByVal firstType As Integer, ByVal levels As Integer, ByVal unused As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim assets As StringListClass = GameList("SE_Data", 148)
        Dim row As Integer = FamilyAssetRow(firstType, x, y)
        If row = -1 Then Return
        Dim newType As Integer = CInt(Val(assets.Data(row, 1))) - levels
        If newType < firstType Then assets.RemoveRow(row) Else assets.Data(row, 1) = newType.ToString
    End Sub

    ' A new asset row (level 1, undamaged, unblocked) with the next free asset id.
    Public Sub Helper_AddAsset(ByVal zoneId As Integer, ByVal x As Integer, ByVal y As Integer, ByVal assetType As Integer, ByVal unused As Boolean)
        Dim assets As StringListClass = GameList("SE_Data", 148)
        assets.AddRowWithData(zoneId.ToString, assetType.ToString, "1", x.ToString, y.ToString, "", "0", "", "0", (assets.GetHighestValue(9, False) + 1).ToString)
    End Sub

    ' Fills the AI's asset presentation list for one zone: per asset of the zone, each production row of
    ' its type in the AI's production list (asset type, category, _, key, amount) with a category > 0.
    Public Sub ExecMakeAssetPresentation(ByVal libName As String, ByVal mode As Integer, ByVal regime As Integer, ByVal zoneId As Integer, ByVal text As String, ByVal f1 As Boolean, ByVal f2 As Boolean, ByVal f3 As Boolean, ByVal f4 As Boolean, ByVal f5 As Boolean, ByVal f6 As Boolean, ByVal f7 As Boolean, ByVal unused1 As Object, ByVal unused2 As Object, ByVal f8 As Boolean, ByVal f9 As Boolean, ByVal f10 As Boolean)
        Dim presentation As StringListClass = AiList(game.DC2AIObj.se1ai.slotAssetPresentation)
        Dim prod As StringListClass = AiList(game.DC2AIObj.se1ai.slotProdType)
        Dim assets As StringListClass = GameList(libName, 148)
        For r = presentation.Length To 0 Step -1
            presentation.RemoveRow(r)
        Next
        For a = 0 To assets.Length
            If CInt(Val(assets.Data(a, 0))) <> zoneId Then Continue For
            For p = 0 To prod.Length
                If prod.Data(p, 0) = assets.Data(a, 1) AndAlso Val(prod.Data(p, 1)) > 0 Then presentation.AddRowWithData(prod.Data(p, 1), assets.Data(a, 1), "", prod.Data(p, 3), prod.Data(p, 4))
            Next
        Next
    End Sub

    '---- units, models, techs ----

    ' A new HQ unit of the regime slot on (x, y) with a new historical unit, appended as the last unit
    ' (the callers read UnitCounter right after).
    Private Sub AddHqUnit(ByVal regimeSlot As Integer, ByVal x As Integer, ByVal y As Integer, ByVal hisType As Integer, ByVal tempVar1 As Integer, ByVal name As String)
        Dim d As DataClass = game.Data
        Dim his As New HistoricalClass With {.Type = hisType, .TempVar1 = tempVar1, .ID = 1 + d.HistoricalUnitObj.Select(Function(h) h.ID).DefaultIfEmpty(0).Max()}
        his.Name = name & " " & his.ID
        ReDim Preserve d.HistoricalUnitObj(d.HistoricalUnitObj.Length)
        d.HistoricalUnitObj(d.HistoricalUnitObj.Length - 1) = his
        d.UnitCounter += 1
        ReDim Preserve d.UnitObj(d.UnitCounter)
        d.UnitObj(d.UnitCounter) = New UnitClass With {.Name = his.Name, .Regime = regimeSlot, .X = x, .Y = y, .IsHQ = True, .Historical = d.HistoricalUnitObj.Length - 1}
        Dim hex As HexClass = d.MapObj(0).HexObj(x, y)
        hex.UnitCounter += 1
        ReDim Preserve hex.UnitList(hex.UnitCounter)
        hex.UnitList(hex.UnitCounter) = d.UnitCounter
    End Sub

    ' A strategic HQ: historical type 8.
    Public Sub Helper_AddShq(ByVal regimeSlot As Integer, ByVal x As Integer, ByVal y As Integer)
        AddHqUnit(regimeSlot, x, y, 8, 0, "SHQ")
    End Sub

    ' An air HQ: historical type 5 marked by TempVar1 = 1, as the AI recognises air HQs.
    Public Sub Helper_AddAirOHQ(ByVal regimeSlot As Integer, ByVal x As Integer, ByVal y As Integer)
        AddHqUnit(regimeSlot, x, y, 5, 1, "Air HQ")
    End Sub

    ' Sets the regime's progress on the tech (SE_Data 187: tech, regime, progress; 100 = known).
    Public Sub Helper_AddFreeTech(ByVal regimeId As Integer, ByVal techId As Integer, ByVal progress As Integer)
        GameList("SE_Data", 187).SetData2(0, techId, 1, regimeId, 2, progress, True)
    End Sub

    ' Points a new model project needs: 300 for a first version (the caller's worked example), half as
    ' much again as the previous version (column 8 of the models list SE_Data 228) for a next one.
    ' The callers give no rates; these are stand-ins.
    Public Function Helper_GetModelCost(ByVal modelTypeId As Integer, ByVal isNextVersion As Boolean, ByVal previousModelId As Integer, ByVal regimeId As Integer) As Integer
        If Not isNextVersion Then Return 300
        Return Math.Max(300, CInt(1.5 * Val(GameList("SE_Data", 228).GetData(0, previousModelId, 8))))
    End Function

    ' A finished model project becomes a model: its row in SE_Data 228 gets the SF type it makes
    ' (column 5: the base SF type of its model type, column 2 of the AI's model types) and its start
    ' round (column 10). The chosen parts are kept nowhere the game reads them.
    Public Sub Helper_NewModel(ByVal modelId As Integer, ByVal part1 As Integer, ByVal part2 As Integer, ByVal part3 As Integer, ByVal regimeId As Integer, ByVal part4 As Integer, ByVal part5 As Integer, ByVal part6 As Integer, ByVal part7 As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal unused1 As Integer, ByVal unused2 As Integer)
        Dim models As StringListClass = GameList("SE_Data", 228)
        Dim modelTypes As StringListClass = AiList(game.DC2AIObj.se1ai.slotModelTypes)
        models.SetData(0, modelId, 5, modelTypes.GetData(0, models.GetData(0, modelId, 1), 2), False)
        models.SetData(0, modelId, 10, game.Data.Round, False)
    End Sub

    ' An air design of the chosen parts: entries Id = part slot 1-7, Weight = part id (Weight(0) < 1 =
    ' no design). Which parts fit which size cannot be inferred, so the design is taken as chosen.
    Public Function Helper_GetViableNewAirModel(ByVal modelTypeId As Integer, ByVal regimeId As Integer, ByVal part1 As Integer, ByVal part2 As Integer, ByVal part3 As Integer, ByVal part4 As Integer, ByVal part5 As Integer, ByVal part6 As Integer, ByVal part7 As Integer, ByVal size As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As SimpleList
        Dim design As New SimpleList
        Dim parts As Integer() = {part1, part2, part3, part4, part5, part6, part7}
        For i = 0 To 6
            design.Add(i + 1, parts(i))
        Next
        Return design
    End Function

    ' Reinforcement list of a TOE (AI's TOE list, columns 7, 9 .. 17 = reinforcement lib ids): Id =
    ' lib id, Weight = how often the TOE lists it.
    Public Function Helper_GetReinfListForToe(ByVal toeId As Integer) As SimpleList
        Dim toes As StringListClass = AiList(game.DC2AIObj.se1ai.slotToeTypes)
        Dim result As New SimpleList
        Dim row As Integer = toes.FindRow(0, toeId)
        For col = 7 To 17 Step 2
            If row > -1 AndAlso Val(toes.Data(row, col)) > 0 Then result.AddWeight(CInt(Val(toes.Data(row, col))), 1, 0, 0, 0, 0, 0, True, False, False)
        Next
        Return result
    End Function

    ' Reinforcement list of an OOB: the lists of the TOEs in columns 12-21 of its row (AI's OOB list).
    Public Function Helper_GetReinfListForOob(ByVal oobId As Integer, ByVal unused As Integer) As SimpleList
        Dim oobs As StringListClass = AiList(game.DC2AIObj.se1ai.slotOobTypes)
        Dim result As New SimpleList
        Dim row As Integer = oobs.FindRow(0, oobId)
        For col = 12 To 21
            If row > -1 AndAlso Val(oobs.Data(row, col)) > 0 Then result.AddWeight(Helper_GetReinfListForToe(CInt(Val(oobs.Data(row, col)))))
        Next
        Return result
    End Function

    ' For each reinforcement entry the regime's best SF type (Id = SF type index, Weight = quantity).
    ' Candidates: types of that reinforcement the regime has a model of (SE_Data 228: model id =
    ' SFTypeVar(81), regime); approved = the model is finished. The best has the highest combat score
    ' (bestCombat), per production cost (bestProd), of the latest version (bestModel).
    Public Function Helper_GetSFtypes_ForReinfList(ByVal reinfList As SimpleList, ByVal bestCombat As Boolean, ByVal bestProd As Boolean, ByVal bestModel As Boolean, ByVal approved As Boolean, ByVal regimeId As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal unused As Object, ByVal flag3 As Boolean) As SimpleList
        Dim d As DataClass = game.Data
        Dim models As StringListClass = GameList("SE_Data", 228)
        Dim result As New SimpleList
        For i = 0 To reinfList.Counter
            Dim best As Integer = -1, bestScore As Double = -1
            For t = 0 To d.SFTypeCounter
                Dim reinf As Integer = d.SFTypeObj(t).ReinforcementType
                Dim row As Integer = models.FindRow2(0, d.SFTypeObj(t).SFTypeVar(81), 2, regimeId)
                If reinf = -1 OrElse d.ReinfLibId(reinf).id <> reinfList.Id(i) OrElse d.SFTypeObj(t).SFTypeVar(81) < 1 OrElse row = -1 Then Continue For
                If approved AndAlso Val(models.Data(row, 7)) < Val(models.Data(row, 8)) Then Continue For
                Dim score As Double = 1
                If bestCombat Then score *= game.HandyFunctionsObj.GetSFTypeCombatValueScore(t)
                If bestProd Then score /= Math.Max(1, game.HandyFunctionsObj.GetSFTypeProdCostScore(t))
                If bestModel Then score *= Math.Max(1, Val(models.Data(row, 4)))
                If score > bestScore Then best = t : bestScore = score
            Next
            If best > -1 Then result.AddWeight(best, reinfList.Weight(i), 0, 0, 0, 0, 0, True, False, False)
        Next
        Return result
    End Function

    ' Items needed to build the SF types: the scenario gives SF types no item costs, so none.
    Public Function Helper_ItemList_ForSFTypeList(ByVal sfTypeList As SimpleList, ByVal flag As Boolean, ByVal factor As Single, ByVal unused As Integer) As SimpleList
        Return New SimpleList
    End Function

    ' Quantity of the SF type in the regime slot's units on hexes with AreaCode(areaSlot) = areaValue
    ' (areaSlot -1 = everywhere).
    Public Function Checksftypeinarea(ByVal areaSlot As Integer, ByVal areaValue As Integer, ByVal sfType As Integer, ByVal regimeSlot As Integer) As Integer
        Dim d As DataClass = game.Data
        Dim qty As Integer
        For u = 0 To d.UnitCounter
            If d.UnitObj(u).Regime <> regimeSlot OrElse d.UnitObj(u).PreDef > -1 Then Continue For
            If areaSlot > -1 AndAlso d.MapObj(0).HexObj(d.UnitObj(u).X, d.UnitObj(u).Y).AreaCode(areaSlot) <> areaValue Then Continue For
            For s = 0 To d.UnitObj(u).SFCount
                If d.SFObj(d.UnitObj(u).SFList(s)).Type = sfType Then qty += d.SFObj(d.UnitObj(u).SFList(s)).Qty
            Next
        Next
        Return qty
    End Function

    '---- zones and game switches ----

    ' Rows in the zones list (SE_Data 123) of the zones paired with this one in the neighbours list (SE_Data 157).
    Public Function helper_GetZoneNeighbourSlots(ByVal zoneId As Integer) As SimpleList
        Dim pairs As StringListClass = GameList("SE_Data", 157)
        Dim zones As StringListClass = GameList("SE_Data", 123)
        Dim result As New SimpleList
        For r = 0 To pairs.Length
            Dim other As String = If(Val(pairs.Data(r, 0)) = zoneId, pairs.Data(r, 1), If(Val(pairs.Data(r, 1)) = zoneId, pairs.Data(r, 0), ""))
            Dim row As Integer = If(other = "", -1, zones.FindRow(0, other))
            If row > -1 Then result.Add(row, 1, 0, 0, 0, 0, 0, True)
        Next
        Return result
    End Function

    Public Function Helper_AreZonesNeighbour(ByVal libName As String, ByVal zone1 As Integer, ByVal zone2 As Integer) As Boolean
        Dim pairs As StringListClass = GameList(libName, 157)
        Return pairs.FindRow2(0, zone1, 1, zone2) > -1 OrElse pairs.FindRow2(0, zone2, 1, zone1) > -1
    End Function

    ' The navy plays when the scenario has sea zones (zones list column 1 = 2).
    Public Function Helper_NavyEnabled() As Boolean
        Return GameList("SE_Data", 123).FindRow(1, 2) > -1
    End Function

    ' Debug mode: game key 900 (SE_Data 156) = 1. The callers do not show where the switch lives, so
    ' 900 is a chosen key.
    Public Function Helper_IsDebug() As Boolean
        Return Val(GameList("SE_Data", 156).GetData(0, 900, 2)) = 1
    End Function

    ' The scenario keeps no temperatures: 0, no winter.
    Public Function Helper_GetMinimumTemperature() As Integer
        Return 0
    End Function

    '---- characters (SE_Data 196: id, .., first name 3, last name 4, regime id 5, role 6, post 7 ..) ----

    Public Function Helper_GetCharacterName(ByVal charId As Integer) As String
        Dim chars As StringListClass = GameList("SE_Data", 196)
        Return Trim(chars.GetData(0, charId, 3) & " " & chars.GetData(0, charId, 4))
    End Function

    ' Sum of the character's skill levels (SE_Data 199: char, skill, _, _, level). Which skills count
    ' for which role is not shown, so every role gets the same rating.
    Public Function Helper_GetCharacterSuitabilityRating(ByVal charId As Integer, ByVal role As Integer, ByVal postId As Integer) As Integer
        Dim skills As StringListClass = GameList("SE_Data", 199)
        Dim total As Integer
        For r = 0 To skills.Length
            If Val(skills.Data(r, 0)) = charId Then total += CInt(Val(skills.Data(r, 4)))
        Next
        Return total
    End Function

    ' A new free character (role 1) of the regime slot, born this round (column 16); returns its id.
    ' The other rolls (points, level, kind) have no column the callers show, so they are not kept.
    Public Function Helper_RollCharacter(ByVal cultureId As Integer, ByVal regimeSlot As Integer, ByVal libName As String, ByVal v1 As Integer, ByVal v2 As Integer, ByVal text As String, ByVal points As Integer, ByVal level As Integer, ByVal kind As Integer, ByVal f1 As Boolean, ByVal v3 As Integer, ByVal v4 As Integer, ByVal f2 As Boolean, ByVal v5 As Integer, ByVal f3 As Boolean) As Integer
        Dim chars As StringListClass = GameList(libName, 196)
        Dim id As Integer = chars.GetHighestValue(0, False) + 1
        ' Every column the game reads as a number (e.g. the combat risk, column 46) starts at 0.
        Dim row As String() = Enumerable.Repeat("0", chars.Width + 1).ToArray()
        row(0) = id.ToString : row(3) = "Leader" : row(4) = "#" & id : row(5) = game.Data.RegimeObj(regimeSlot).id.ToString : row(6) = "1" : row(16) = game.Data.Round.ToString
        chars.AddRowWithData(row)
        Return id
    End Function

    ' How alike a regime's profile keys are to a faction: no faction profile is kept, so neutral (0).
    Public Function Helper_GetSimilarityWithFaction(ByVal profile As SimpleStringList, ByVal factionValue As Integer) As Integer
        Return 0
    End Function

    ' Hardcoded diplomatic modifiers between two regimes: the scenario defines none, so 0.
    Public Function CheckHardcoded_DiplomaticModifier(ByVal regimeId1 As Integer, ByVal regimeId2 As Integer) As Integer
        Return 0
    End Function

    ' Only IF 42 is called, with (trade house, regime): read as the regime's number of maritime
    ' contracts (SE_Navy 555: house, regime, type 2) with that trade house.
    Public Function checkHardcodedIF(ByVal ifNr As Integer, ByVal house As Integer, ByVal regimeId As Integer, ByVal unused As Integer) As Integer
        Dim contracts As StringListClass = GameList("SE_Navy", 555)
        Dim count As Integer
        For r = 0 To contracts.Length
            If Val(contracts.Data(r, 0)) = house AndAlso Val(contracts.Data(r, 1)) = regimeId AndAlso Val(contracts.Data(r, 2)) = 2 Then count += 1
        Next
        Return count
    End Function

    '---- player-GUI actions the AI triggers (their data effect) ----

    ' Marks the card's possible targets: every other regime (TempSelectable) and the own units (TempUnitSelectable).
    Public Sub Hardcoded_Gui_CardMapSelect(ByVal cardSlot As Integer)
        Dim d As DataClass = game.Data
        For r = 0 To d.RegimeCounter
            d.RegimeObj(r).TempSelectable = r <> d.Turn
        Next
        For u = 0 To d.UnitCounter
            d.UnitObj(u).TempUnitSelectable = d.UnitObj(u).Regime = d.Turn AndAlso d.UnitObj(u).PreDef = -1
        Next
    End Sub

    ' Scraps QTY of the unit UNR's subformation SFNR; an emptied subformation leaves the unit.
    Public Sub Hardcoded_Gui_Scrap_Commence(ByVal unused As Integer)
        Dim d As DataClass = game.Data
        Dim sfNr As Integer = UdsInput("SFNR")
        Dim unit As UnitClass = d.UnitObj(UdsInput("UNR"))
        d.SFObj(sfNr).Qty -= Math.Min(d.SFObj(sfNr).Qty, UdsInput("QTY"))
        If d.SFObj(sfNr).Qty = 0 Then
            unit.SFList = unit.SFList.Where(Function(s) s <> sfNr).ToArray()
            unit.SFCount = unit.SFList.Length - 1
        End If
    End Sub

    ' Cancelling a contract: the caller removes the contract row itself, so nothing is left to do.
    Public Sub Hardcoded_Gui_Naval_Contract_Details(ByVal unused As Integer)
    End Sub

    ' Buys a maritime contract from the inputs: a contract row (SE_Navy 555: house, regime, 2, from x,
    ' to x, _, start round, end round, from y, to y, LIS) and the price off the regime's credits (SE_Data 210).
    Public Sub ExecHardcodedDecision_TradeContractMaritime(ByVal unused As Integer)
        Dim d As DataClass = game.Data
        Dim regimeId As Integer = d.RegimeObj(d.Turn).id
        GameList("SE_Navy", 555).AddRowWithData(UdsInput("INSTANCE1ID"), regimeId, "2", UdsInput("FROMX1"), UdsInput("TRANSPORTX1"), "", d.Round, d.Round + UdsInput("CONTRACT_ROUNDS1"), UdsInput("FROMY1"), UdsInput("TRANSPORTY1"), UdsInput("CONTRACT_LIS1"))
        Dim keys As StringListClass = GameList("SE_Data", 210)
        keys.SetData2(0, regimeId, 1, "credits", 2, CInt(Val(keys.GetData2(0, regimeId, 1, "credits", 2))) - UdsInput("CONTRACT_PRICE1"), True)
    End Sub

    ' A trade-house policy from the inputs: the regime spends POLICY_SLIDER influence points at house
    ' INSTANCE1ID (SE_Trade 549: house, regime, key, value), the points the AI sizes its policies by.
    ' What a policy then does in the house is not shown by the callers, so nothing more is kept.
    Public Sub ExecHardcodedDecision_MTH_Policy(ByVal unused As Integer)
        Dim reputation As StringListClass = GameList("SE_Trade", 549)
        Dim house As Integer = UdsInput("INSTANCE1ID")
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        reputation.SetData3(0, house, 1, regimeId, 2, "influencePoints", 3, CInt(Val(reputation.GetData3(0, house, 1, regimeId, 2, "influencePoints", 3))) - UdsInput("POLICY_SLIDER"), True)
    End Sub

    '---- maritime trade ----

    ' Coast hexes of a sea zone: land hexes next to a sea hex of that zone (hex lib var "Zones"). The
    ' island hex given is not needed: the caller keeps only hexes of that island itself.
    Public Function Maritime_Ports_LandingZones_Around_Sea(ByVal seaZoneId As Integer, ByVal islandX As Integer, ByVal islandY As Integer) As CoordList
        Return CoastHexes(seaZoneId, False)
    End Function

    ' Ports on a sea zone: its coast hexes with a port asset (naval 571-579, makeshift 581, private 591-599).
    Public Function Maritime_Ports_GetSourcePortsForTarget(ByVal seaZoneId As Integer) As CoordList
        Return CoastHexes(seaZoneId, True)
    End Function

    Private Function CoastHexes(ByVal seaZoneId As Integer, ByVal portsOnly As Boolean) As CoordList
        Dim d As DataClass = game.Data
        Dim handy As HandyFunctionsclass = game.HandyFunctionsObj
        Dim zonesVar As Integer = d.FindLibVar("Zones", "SE_Data")
        Dim assets As StringListClass = GameList("SE_Data", 148)
        Dim result As New CoordList
        For x = 0 To d.MapObj(0).MapWidth
            For y = 0 To d.MapObj(0).MapHeight
                If handy.IsHexSea(x, y, 0) Then Continue For
                If portsOnly AndAlso Not Enumerable.Range(0, assets.Length + 1).Any(Function(r) Val(assets.Data(r, 3)) = x AndAlso Val(assets.Data(r, 4)) = y AndAlso IsPort(CInt(Val(assets.Data(r, 1))))) Then Continue For
                For side = 1 To 6
                    Dim n As Coordinate = handy.HexNeighbour(x, y, 0, side)
                    If n.onmap AndAlso handy.IsHexSea(n.x, n.y, 0) AndAlso d.MapObj(0).HexObj(n.x, n.y).GetHexLibVarValue(zonesVar) = seaZoneId Then
                        result.Add(x, y)
                        Exit For
                    End If
                Next
            Next
        Next
        Return result
    End Function

    Private Shared Function IsPort(ByVal assetType As Integer) As Boolean
        Return (assetType >= 571 AndAlso assetType <= 579) OrElse assetType = 581 OrElse (assetType >= 591 AndAlso assetType <= 599)
    End Function

    ' Price of shipping lisAmount with a trade house from (fromX, fromY) to (toX, toY): data2 = LIS the
    ' house's ships can still carry after it (100 per ship, less its running contracts), data1 =
    ' shortage level 0-5 (one per 500 LIS missing), x = y = price: 10 per hex, at least 100, plus a
    ' fifth per shortage level. The callers give no rates; these are stand-ins.
    Public Function Maritime_Ports_BasePrice(ByVal house As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal toX As Integer, ByVal toY As Integer, ByVal lisAmount As Integer) As Coordinate
        Dim contracts As StringListClass = GameList("SE_Navy", 555)
        Dim price As Coordinate
        price.data2 = 100 * CInt(Val(GameList("SE_Trade", 550).GetData2(0, house, 1, "ships", 2))) - lisAmount
        For r = 0 To contracts.Length
            If Val(contracts.Data(r, 0)) = house AndAlso Val(contracts.Data(r, 2)) = 2 AndAlso Val(contracts.Data(r, 7)) >= game.Data.Round Then price.data2 -= CInt(Val(contracts.Data(r, 10)))
        Next
        price.data1 = Math.Min(5, Math.Max(0, CInt(Math.Ceiling(-price.data2 / 500))))
        price.x = CInt(Math.Max(100, 10 * game.HandyFunctionsObj.Distance(fromX, fromY, 0, toX, toY, 0, 9999)) * (1 + price.data1 / 5))
        price.y = price.x
        Return price
    End Function

    ' Price factor of a trade house's ports: the scenario gives none, so 1.
    Public Function Maritime_Ports_PriceMod(ByVal house As Integer, ByVal unused As Integer, ByVal flag As Boolean) As Single
        Return 1
    End Function

    ' Price factor of a trade house's liquidity: the scenario gives none, so 1.
    Public Function Martime_Liquidity_PriceMod(ByVal house As Integer) As Single
        Return 1
    End Function
End Class
