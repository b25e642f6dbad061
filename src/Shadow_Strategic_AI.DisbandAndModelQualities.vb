' Runs two AI passes for the regime in RegimeId. DisbandExcessTroops walks every HQ in ShqList and
' scraps about half of each qualifying subformation through the EditObj UDS inputs and the scrap
' handler. SetModelQualities takes this regime's rows in the regime-models string list one
' reinforcement type at a time and ranks them. Theater 2 rows are scored by a matchup estimate and
' other rows by version. It writes a quality level from 2 to 5 into column 9 of that list and into
' the SFType quality list. Both methods need slotRegimeModels and slotsftypequality to be set
' first, and each clears the AI log at the start and writes it under its own tag at the end.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class Shadow_Strategic_AI

    ''' <summary>
    ''' Index into data.StringListObj of the SFType quality list; SetModelQualities writes each
    ''' model's final level there, so it must be set before that method runs.
    ''' </summary>
    Public slotsftypequality As Integer
    ''' <summary>
    ''' Index into data.StringListObj of the regime-models list. The columns read here are 0 model
    ''' id, 2 regime id, 4 version, 5 SFType id and 6 the BpRAM value used to group similar models.
    ''' Column 9 receives the quality level, and column 11 holds the production cost when the list
    ''' is wide enough.
    ''' </summary>
    Public slotRegimeModels As Integer

    ''' <summary>
    ''' shqHisId, shqHisNr and shqName hold the HQ that DisbandExcessTroops is working on; they are
    ''' overwritten on every pass of its outer loop and keep the last HQ's values afterwards.
    ''' </summary>
    Public shqHisId As Integer
    Public shqHisNr As Integer
    Public shqName As String

    ''' <summary>
    ''' Scraps part of each qualifying subformation in the HQ units listed in ShqList. For each one
    ''' it clears the UDS inputs, sets SFNR, UNR, CHOICE and QTY, and then calls
    ''' Hardcoded_Gui_Scrap_Commence.
    ''' </summary>
    Public Sub DisbandExcessTroops()

        Dim x As Integer
        Dim s As Integer

        Dim s3 As String = "8600a_AI_DisbandExcessTroops"
        ai.ClearLog()
        ai.AddLog("")
        ai.AddLog(s3)
        ai.AddLog("")

        Dim sfIndex As Integer
        Dim sfQty As Integer
        Dim sfTypeIndex As Integer
        Dim sfModelId As Integer
        Dim thisValue As Integer
        Dim p As Integer
        Dim scrapQty As Integer

        For x = 0 To ShqList.Counter
            ' The HQ id is turned into a historical-unit index and then into the live unit index
            ' in shqUnitNr, which the inner loop reads.
            shqHisId = ShqList.Id(x)
            shqHisNr = ai.game.HandyFunctionsObj.GetHistoricalUnitByID(shqHisId)
            shqUnitNr = ai.game.HandyFunctionsObj.GetUnitByHistorical(shqHisNr)
            shqName = data.HistoricalUnitObj(shqHisNr).Name

            ai.AddLog("Checking " & shqName)

            ' Runs from the last SFList slot down to 0, so if a scrap removes an entry, the slots
            ' still to be visited keep their positions.
            For s = data.UnitObj(shqUnitNr).SFCount To 0 Step -1
                sfIndex = data.UnitObj(shqUnitNr).SFList(s)
                ' sfTypeIndex holds the SFType index and p the People index.
                sfTypeIndex = data.SFObj(sfIndex).Type
                sfQty = data.SFObj(sfIndex).Qty

                p = data.SFObj(sfIndex).People
                ' SFTypeVar(81) serves as the type's model id; a value of 0 or less means the
                ' entry is skipped by the test below.
                sfModelId = data.SFTypeObj(sfTypeIndex).SFTypeVar(81)
                thisValue = data.PeopleObj(p).tv1

                ' All three must hold: People tv1 below 10, a positive model id and a quantity
                ' left to scrap.
                If thisValue < 10 And sfModelId > 0 And sfQty > 0 Then
                    ai.AddLog("We have " & sfQty.ToString & "x " & data.SFTypeObj(sfTypeIndex).Name & " present. Lets half that!")

                    ' Inputs are cleared first so values from the previous scrap do not carry into
                    ' this one.
                    DrawMod.TGame.EditObj.UDSClearInput()
                    DrawMod.TGame.EditObj.UDSAddInput("SFNR", sfIndex)
                    DrawMod.TGame.EditObj.UDSAddInput("UNR", shqUnitNr)
                    ' sfModelId, the type's SFTypeVar(81), is passed as the scrap choice. The test above
                    ' guarantees it is above 0.
                    DrawMod.TGame.EditObj.UDSAddInput("CHOICE", sfModelId)
                    ' Half the quantity rounded up, never below 1: 5 gives Ceiling(2.5) = 3, 4
                    ' gives 2, and 1 gives 1, so a single-item subformation is scrapped whole. The
                    ' / operator divides as a floating value, so the half is not truncated before
                    ' Ceiling.
                    scrapQty = Math.Max(1, CInt(Math.Ceiling(sfQty / 2)))
                    DrawMod.TGame.EditObj.UDSAddInput("QTY", scrapQty)
                    ' The scrap runs at once inside the loop and IO_AddClear follows; both happen
                    ' once per qualifying subformation.
                    DrawMod.TGame.EventRelatedObj.Hardcoded_Gui_Scrap_Commence(0)
                    DrawMod.TGame.EventRelatedObj.IO_AddClear()
                End If
            Next
        Next

        ' The log gathered since ClearLog is written under the same tag that headed it.
        ai.WriteLog(s3)
    End Sub

    ''' <summary>
    ''' For each reinforcement type, collects this regime's model rows, weights them, sorts them
    ''' best first and maps rank, version, cost and type flags to a quality level. That level is
    ''' stored in column 9 and mirrored into the quality list. The top-entry raises and the
    ''' minimum-level pass may then lift it further.
    ''' </summary>
    Public Sub SetModelQualities()
        'This will set the quality level (SF version) of all units
        Dim x As Integer
        Dim modelId As Integer
        Dim modelRow As Integer
        Dim modelVersion As Integer
        Dim modelRegimeId As Integer
        Dim combatMissionLevel As Integer
        Dim modelStatus As String
        Dim modelTypeId As Integer
        Dim modelProductionCost As Integer
        Dim modelBpOH As Integer
        Dim modelBpRAM As Integer
        Dim modelBpS As Integer
        Dim modelBpF As Integer
        Dim newLevel As Integer
        Dim s3 As String = "8600b_AI_SetModelQuality"

        ai.ClearLog()
        ai.AddLog("")
        ai.AddLog(s3)
        ai.AddLog("")

        Dim combat As Integer


        'Look for Top Performer
        Dim topPerformer As SimpleList
        ' foundRelevant becomes True when any matching row has a production cost above 0; the
        ' ranking loop then sets costed rows to 2 and lifts free rows by one.
        Dim foundRelevant As Boolean
        ' highestResult and topModelVersion track the best 59 to 61 score seen so far in this
        ' reinforcement type.
        Dim highestResult As Integer
        ' highestBomberResult and topVersion do the same for the 62 and 63 branch; both pairs are
        ' reset for every reinforcement type.
        Dim highestBomberResult As Integer
        Dim otherTypeIndex As Integer
        Dim topVersion As Integer
        ' highestLevel is the largest level given in the ranking loop before the floor of 2, and
        ' gates the two top-entry raises.
        Dim highestLevel As Integer
        Dim y As Integer
        Dim z As Integer

        Dim otherModelBpRAM As Integer
        Dim topModelVersion As Integer

        Dim modelVar64 As Integer
        Dim modelVar65 As Integer
        Dim modelVar66 As Integer

        ' Each reinforcement type index from 0 to ReinfCounter is handled on its own with a fresh
        ' topPerformer list.
        For x = 0 To data.ReinfCounter
            topPerformer = New SimpleList
            foundRelevant = False
            highestBomberResult = 0
            topVersion = 0
            highestResult = 0
            topModelVersion = 0

            ' The row loop runs to Length inclusive; each row yields at most one topPerformer
            ' entry, whose Id is the row number y.
            For y = 0 To data.StringListObj(slotRegimeModels).Length
                modelId = Val(data.StringListObj(slotRegimeModels).Data(y, 0))
                modelBpOH = Val(data.StringListObj(slotRegimeModels).Data(y, 1))
                modelRegimeId = Val(data.StringListObj(slotRegimeModels).Data(y, 2))
                modelStatus = data.StringListObj(slotRegimeModels).Data(y, 3)
                modelVersion = Val(data.StringListObj(slotRegimeModels).Data(y, 4))
                modelTypeId = Val(data.StringListObj(slotRegimeModels).Data(y, 5))
                modelBpRAM = Val(data.StringListObj(slotRegimeModels).Data(y, 6))
                modelBpS = Val(data.StringListObj(slotRegimeModels).Data(y, 7))
                modelBpF = Val(data.StringListObj(slotRegimeModels).Data(y, 8))
                ' Production cost comes from column 11 only when Width is at least 11; otherwise
                ' it is 0, which the later cost rules treat as free.
                If data.StringListObj(slotRegimeModels).Width >= 11 Then
                    modelProductionCost = Val(data.StringListObj(slotRegimeModels).Data(y, 11))
                Else
                    modelProductionCost = 0
                End If

                If modelRegimeId = RegimeId Then 'we are only interested in our own units
                    ' combat is reused as the SFType index; -1 means the SFType id was not found
                    ' and the row is dropped.
                    combat = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(modelTypeId)

                    'We have a Model <-> SFType connection, now we have to check the reinforcement type of the SFType
                    If combat > -1 Then
                        If data.SFTypeObj(combat).ReinforcementType = x Then 'we have selected only the right reinforcement type
                            If modelProductionCost > 0 Then
                                foundRelevant = True
                            End If

                            ' Theater 2 rows get a matchup score as weight; all other rows are
                            ' weighted by version alone.
                            If DrawMod.TGame.Data.SFTypeObj(combat).Theater = 2 Then
                                Dim otherModelId As Integer
                                Dim combatVal As Integer
                                Dim prodCostScore As Integer

                                Dim enemySimilFighterStrength As Integer
                                Dim enemySimilFighterDefense As Integer
                                Dim enemySimilBomberStrength As Integer
                                Dim enemySimilBomberDefense As Integer
                                Dim enemyFighterStrength As Integer
                                Dim enemyFighterDefense As Integer
                                Dim enemyBomberStrength As Integer
                                Dim enemyBomberDefense As Integer

                                Dim enemySimilRegime As Integer
                                Dim foundEnemy As Boolean

                                ' Starts at 0, so a Theater 2 type whose reinforcement id is none
                                ' of 59 to 63 stays 0 through every later multiplication and ends
                                ' with weight 0.
                                combatMissionLevel = 0

                                If data.ReinfId(data.SFTypeObj(combat).ReinforcementType) = 59 Or data.ReinfId(data.SFTypeObj(combat).ReinforcementType) = 60 Or data.ReinfId(data.SFTypeObj(combat).ReinforcementType) = 61 Then
                                    enemySimilFighterStrength = 0
                                    enemySimilFighterDefense = 0
                                    enemySimilRegime = 0
                                    enemyFighterStrength = 0
                                    enemyFighterDefense = 0

                                    ' Two tallies over every Theater 2 type. The first takes types
                                    ' whose model shares this row's BpRAM value or is this model
                                    ' itself. The second takes the rest whose model row carries
                                    ' RegimeId. Each type adds SFTypeVar(3)+1 to strength. Defense
                                    ' adds SFTypeVar(6)+1 plus SFTypeVar(4)/10 in the first tally
                                    ' and SFTypeVar(4)+1 in the second.
                                    For otherTypeIndex = 0 To ai.game.Data.SFTypeCounter
                                        If data.SFTypeObj(otherTypeIndex).Theater = 2 Then
                                            otherModelId = ai.game.Data.SFTypeObj(otherTypeIndex).SFTypeVar(81)
                                            ' GetData is called with column 0 and the other type's
                                            ' model id, reading column 6 here and column 2 below.
                                            otherModelBpRAM = Val(data.StringListObj(slotRegimeModels).GetData((0), (otherModelId), (6)))

                                            enemySimilRegime = Val(data.StringListObj(slotRegimeModels).GetData((0), (otherModelId), (2)))

                                            If otherModelBpRAM = modelBpRAM Or modelId = otherModelId Then
                                                enemySimilFighterStrength = enemySimilFighterStrength + data.SFTypeObj(otherTypeIndex).SFTypeVar(3) + 1
                                                enemySimilFighterDefense = enemySimilFighterDefense + data.SFTypeObj(otherTypeIndex).SFTypeVar(6) + 1
                                                enemySimilFighterDefense = enemySimilFighterDefense + CInt(data.SFTypeObj(otherTypeIndex).SFTypeVar(4) / 10)
                                            ElseIf enemySimilRegime = RegimeId Then
                                                enemyFighterStrength = enemyFighterStrength + data.SFTypeObj(otherTypeIndex).SFTypeVar(3) + 1
                                                enemyFighterDefense = enemyFighterDefense + data.SFTypeObj(otherTypeIndex).SFTypeVar(4) + 1
                                            End If
                                        End If
                                    Next

                                    foundEnemy = False
                                    ' Both below 2 means the first tally found nothing of weight,
                                    ' so the second tally replaces it and foundEnemy marks this
                                    ' fallback.
                                    If enemySimilFighterStrength < 2 And enemySimilFighterDefense < 2 Then
                                        enemySimilFighterStrength = enemyFighterStrength
                                        enemySimilFighterDefense = enemyFighterDefense
                                        foundEnemy = True
                                    End If

                                    ' Clamping to 1 keeps the division below from dividing by
                                    ' zero.
                                    If enemySimilFighterStrength < 1 Then
                                        enemySimilFighterStrength = 1
                                    End If
                                    If enemySimilFighterDefense < 1 Then
                                        enemySimilFighterDefense = 1
                                    End If
                                    ' The inner CInt rounds defense times 10 over strength, which
                                    ' is then multiplied by the root of the larger value plus 1.
                                    ' Example: strength 5 and defense 8 give 80/5 = 16, and 16
                                    ' times Sqrt(9) = 3 gives 48.
                                    combatMissionLevel = CInt(CInt(enemySimilFighterDefense * 10 / enemySimilFighterStrength) * Math.Sqrt(Math.Max(enemySimilFighterStrength, enemySimilFighterDefense) + 1))

                                    ' Only rows met earlier in the row loop count, so the result
                                    ' depends on row order. Once the best so far has a positive
                                    ' version, a fallback row scoring below it is lifted to that
                                    ' best.
                                    If combatMissionLevel > highestResult Then
                                        highestResult = combatMissionLevel
                                        topModelVersion = modelVersion
                                    ElseIf foundEnemy = True And topModelVersion > 0 And combatMissionLevel < highestResult Then
                                        combatMissionLevel = highestResult
                                    End If

                                    ' Adds half the score per version step: 48 at version 2
                                    ' becomes 48 + 48 = 96, and at version 1 it becomes 72.
                                    combatMissionLevel = combatMissionLevel + CInt(combatMissionLevel * modelVersion / 2)

                                    ' Multiplies by 500 and then divides three times by AirAPRule,
                                    ' with floors of 6, 8 and 10. With AirAPRule at most 6 the net
                                    ' factor is 500/480, so 96 goes to 48000, 8000, 1000 and
                                    ' finally 100. With AirAPRule 12 it goes to 4000, 333 and then
                                    ' 28, so a higher AirAPRule cuts the score steeply.
                                    combatMissionLevel = combatMissionLevel * 500
                                    combatMissionLevel = CInt(combatMissionLevel / Math.Max(6, data.SFTypeObj(combat).AirAPRule))
                                    combatMissionLevel = CInt(combatMissionLevel / Math.Max(8, data.SFTypeObj(combat).AirAPRule))
                                    combatMissionLevel = CInt(combatMissionLevel / Math.Max(10, data.SFTypeObj(combat).AirAPRule))
                                ElseIf data.ReinfId(data.SFTypeObj(combat).ReinforcementType) = 62 Or data.ReinfId(data.SFTypeObj(combat).ReinforcementType) = 63 Then
                                    enemySimilBomberStrength = 0
                                    enemySimilBomberDefense = 0
                                    enemySimilRegime = 0
                                    enemyBomberStrength = 0
                                    enemyBomberDefense = 0

                                    For otherTypeIndex = 0 To ai.game.Data.SFTypeCounter
                                        If data.SFTypeObj(otherTypeIndex).Theater = 2 Then
                                            otherModelId = ai.game.Data.SFTypeObj(otherTypeIndex).SFTypeVar(81)
                                            otherModelBpRAM = Val(data.StringListObj(slotRegimeModels).GetData((0), (otherModelId), (6)))

                                            enemySimilRegime = Val(data.StringListObj(slotRegimeModels).GetData((0), (otherModelId), (2)))

                                            If otherModelBpRAM = modelBpRAM Or modelId = otherModelId Then
                                                enemySimilBomberStrength = enemySimilBomberStrength + data.SFTypeObj(otherTypeIndex).SFTypeVar(3) + 1
                                                enemySimilBomberDefense = enemySimilBomberDefense + data.SFTypeObj(otherTypeIndex).SFTypeVar(4) + 1
                                            ElseIf enemySimilRegime = RegimeId Then
                                                enemyBomberStrength = enemyBomberStrength + data.SFTypeObj(otherTypeIndex).SFTypeVar(3) + 1
                                                enemyBomberDefense = enemyBomberDefense + data.SFTypeObj(otherTypeIndex).SFTypeVar(4) + 1
                                            End If
                                        End If
                                    Next

                                    foundEnemy = False
                                    ' When the similar total is below a quarter of the combined
                                    ' total, strength and defense are blended toward the second
                                    ' tally in proportion. Example: similar 3 and 3 against other
                                    ' 30 and 30 gives a quarter of 66 = 16.5 and a ratio of 6/16.5
                                    ' ≈ 0.36. Strength becomes CInt(0.36*3 + 0.64*30) = 20.
                                    If enemySimilBomberStrength > 1 And enemySimilBomberDefense > 1 And enemySimilBomberStrength + enemySimilBomberDefense < (enemyBomberStrength + enemyBomberDefense + enemySimilBomberStrength + enemySimilBomberDefense) / 4 Then
                                        Dim similRatio As Single
                                        similRatio = (enemySimilBomberStrength + enemySimilBomberDefense) / ((enemyBomberStrength + enemyBomberDefense + enemySimilBomberStrength + enemySimilBomberDefense) / 4)

                                        If similRatio > 1 Then
                                            similRatio = 1
                                        End If
                                        If similRatio < 0 Then
                                            similRatio = 0
                                        End If

                                        enemySimilBomberStrength = CInt((similRatio * enemySimilBomberStrength) + ((1 - similRatio) * enemyBomberStrength))
                                        enemySimilBomberDefense = CInt((similRatio * enemySimilBomberDefense) + ((1 - similRatio) * enemyBomberDefense))
                                    End If


                                    ' If both similar values are still below 2, the second tally
                                    ' replaces them outright and foundEnemy is set, as in the 59
                                    ' to 61 branch.
                                    If enemySimilBomberStrength < 2 And enemySimilBomberDefense < 2 Then
                                        enemySimilBomberStrength = enemyBomberStrength
                                        enemySimilBomberDefense = enemyBomberDefense
                                        foundEnemy = True
                                    End If

                                    If enemySimilBomberStrength < 1 Then
                                        enemySimilBomberStrength = 1
                                    End If
                                    If enemySimilBomberDefense < 1 Then
                                        enemySimilBomberDefense = 1
                                    End If
                                    combatMissionLevel = CInt(CInt(enemySimilBomberDefense * 10 / enemySimilBomberStrength) * Math.Sqrt(Math.Max(enemySimilBomberStrength, enemySimilBomberDefense) + 1))

                                    ' Same best-so-far rule as the 59 to 61 branch, using its own
                                    ' trackers.
                                    If combatMissionLevel > highestBomberResult Then
                                        highestBomberResult = combatMissionLevel
                                        topVersion = modelVersion
                                    ElseIf foundEnemy = True And topVersion > 0 And combatMissionLevel < highestBomberResult Then
                                        combatMissionLevel = highestBomberResult
                                    End If

                                    ' Version bonus and AirAPRule scaling match the 59 to 61
                                    ' branch.
                                    combatMissionLevel = combatMissionLevel + CInt(combatMissionLevel * modelVersion / 2)

                                    combatMissionLevel = combatMissionLevel * 500
                                    combatMissionLevel = CInt(combatMissionLevel / Math.Max(6, data.SFTypeObj(combat).AirAPRule))
                                    combatMissionLevel = CInt(combatMissionLevel / Math.Max(8, data.SFTypeObj(combat).AirAPRule))
                                    combatMissionLevel = CInt(combatMissionLevel / Math.Max(10, data.SFTypeObj(combat).AirAPRule))
                                End If


                                ' Types with SFTypeVar(18) below 1 get half again on their score
                                ' before the cost scaling.
                                If data.SFTypeObj(combat).SFTypeVar(18) < 1 Then
                                    combatMissionLevel = CInt(combatMissionLevel * 1.5)
                                End If

                                combatVal = (DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(combat) * 10)
                                prodCostScore = DrawMod.TGame.HandyFunctionsObj.GetSFTypeProdCostScore(combat)

                                If prodCostScore < 1 Then
                                    prodCostScore = 1
                                End If

                                ' The weight scales with the square of combatVal and inversely with
                                ' the cost score, which was clamped to 1 to avoid dividing by
                                ' zero. Example: 156 with combat score 5 (combatVal 50) and cost
                                ' score 20 gives 236, then 590.
                                combatMissionLevel = CInt(combatMissionLevel * combatVal / 33)
                                combatMissionLevel = CInt(combatMissionLevel * combatVal / prodCostScore)

                                ' The weight is the Theater 2 score. The production cost goes in
                                ' as the third argument, which the ranking loop reads back as
                                ' Data1, and Data5 starts at 0.
                                topPerformer.Add(y, combatMissionLevel, modelProductionCost, 0, 0, 0, 0, True, False)
                            Else
                                ' Rows outside Theater 2 are weighted by version, so newer
                                ' versions rank higher.
                                topPerformer.Add(y, modelVersion, modelProductionCost, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next

            ' Counter is -1 when no row matched, so a reinforcement type with no models of this
            ' regime is skipped and nothing is written for it.
            If topPerformer.Counter > -1 Then
                ai.AddLog("Reinforcement Type " & x.ToString & " : " & data.ReinfName(x))
                ' Sorted so the highest weight sits at index 0; the rank blocks below work on
                ' these positions.
                topPerformer.ReverseSort()

                ' With four or more entries, every weight is scaled by 100. Entries below the top
                ' whose type has SFTypeVar 64, 65 or 66 set are divided down and may get a minimum
                ' level in Data5. Position 1 reacts only to 66, position 2 to 66 or 65, and
                ' position 3 and later to any of the three. From position 4 on, the weight drops
                ' by 100 with no minimum level. Example: second place with 66 set and weight 9
                ' becomes 900, then 90, with Data5 4.
                If topPerformer.Counter >= 3 Then
                    For y = 0 To topPerformer.Counter
                        topPerformer.Weight(y) = topPerformer.Weight(y) * 100
                        modelRow = topPerformer.Id(y)
                        modelId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 0))
                        modelVersion = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 4))
                        modelTypeId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 5))
                        ' z is valid because entries were only added after the same lookup
                        ' returned an index above -1.
                        z = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(modelTypeId)
                        modelVar65 = ai.game.Data.SFTypeObj(z).SFTypeVar(65)
                        modelVar64 = ai.game.Data.SFTypeObj(z).SFTypeVar(64)
                        modelVar66 = ai.game.Data.SFTypeObj(z).SFTypeVar(66)
                        If y <> 0 Then
                            If y = 1 Then
                                If modelVar66 > 0 Then
                                    topPerformer.Weight(y) = CInt(topPerformer.Weight(y) / 10)
                                    topPerformer.Data5(y) = 4
                                End If
                            ElseIf y = 2 Then
                                If modelVar66 > 0 Or modelVar65 > 0 Then
                                    topPerformer.Weight(y) = CInt(topPerformer.Weight(y) / 20)
                                    topPerformer.Data5(y) = 3
                                End If
                            ElseIf y = 3 Then
                                If modelVar66 > 0 Or modelVar65 > 0 Or modelVar64 > 0 Then
                                    topPerformer.Weight(y) = CInt(topPerformer.Weight(y) / 30)
                                    topPerformer.Data5(y) = 3
                                End If
                            ElseIf modelVar66 > 0 Or modelVar65 > 0 Or modelVar64 > 0 Then
                                topPerformer.Weight(y) = CInt(topPerformer.Weight(y) / 100)
                            End If
                        End If
                    Next
                End If

                ' With exactly three entries, position 1 reacts to 66 or 65 and gets Data5 4, and
                ' position 2 reacts to any of the three and gets Data5 3.
                If topPerformer.Counter = 2 Then
                    For y = 0 To topPerformer.Counter
                        topPerformer.Weight(y) = topPerformer.Weight(y) * 100
                        modelRow = topPerformer.Id(y)
                        modelId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 0))
                        modelVersion = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 4))
                        modelTypeId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 5))
                        z = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(modelTypeId)
                        modelVar65 = ai.game.Data.SFTypeObj(z).SFTypeVar(65)
                        modelVar64 = ai.game.Data.SFTypeObj(z).SFTypeVar(64)
                        modelVar66 = ai.game.Data.SFTypeObj(z).SFTypeVar(66)
                        If y <> 0 Then
                            If y = 1 Then
                                If modelVar66 > 0 Or modelVar65 > 0 Then
                                    topPerformer.Weight(y) = CInt(topPerformer.Weight(y) / 20)
                                    topPerformer.Data5(y) = 4
                                End If
                            ElseIf y = 2 Then
                                If modelVar66 > 0 Or modelVar65 > 0 Or modelVar64 > 0 Then
                                    topPerformer.Weight(y) = CInt(topPerformer.Weight(y) / 30)
                                    topPerformer.Data5(y) = 3
                                End If
                            End If
                        End If
                    Next
                End If

                ' With two entries only position 1 is checked, for 66 or 65. A single entry passes
                ' through none of these blocks and keeps its unscaled weight, since it ranks
                ' alone.
                If topPerformer.Counter = 1 Then
                    For y = 0 To topPerformer.Counter
                        topPerformer.Weight(y) = topPerformer.Weight(y) * 100
                        modelRow = topPerformer.Id(y)
                        modelId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 0))
                        modelVersion = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 4))
                        modelTypeId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 5))
                        z = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(modelTypeId)
                        modelVar65 = ai.game.Data.SFTypeObj(z).SFTypeVar(65)
                        modelVar64 = ai.game.Data.SFTypeObj(z).SFTypeVar(64)
                        modelVar66 = ai.game.Data.SFTypeObj(z).SFTypeVar(66)
                        If y <> 0 Then
                            If y = 1 Then
                                If modelVar66 > 0 Or modelVar65 > 0 Then
                                    topPerformer.Weight(y) = CInt(topPerformer.Weight(y) / 20)
                                    topPerformer.Data5(y) = 4
                                End If
                            End If
                        End If
                    Next
                End If

                ' Sorting again lets demoted entries fall below the ones they outranked, which
                ' changes the position levels they receive next.
                topPerformer.ReverseSort()

                ' Position 0 starts at level 4, position 1 at 3 and all others at 2.
                highestLevel = 0
                For y = 0 To topPerformer.Counter
                    If y = 0 Then
                        'targetlevel
                        newLevel = 4
                    ElseIf y = 1 Then
                        'targetlevel
                        newLevel = 3
                    Else
                        'targetlevel
                        newLevel = 2
                    End If

                    modelRow = topPerformer.Id(y)
                    modelId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 0))
                    modelVersion = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 4))
                    modelTypeId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 5))
                    combat = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(modelTypeId)

                    ' The version caps, cost rule and flag floors apply only outside Theater 2.
                    ' Version 1 forces 2 and version 2 caps at 3. The version 3 cap of 4 has no
                    ' effect, since no starting level exceeds 4.
                    If data.SFTypeObj(combat).Theater <> 2 Then
                        If modelVersion = 1 Then
                            newLevel = 2
                        ElseIf modelVersion = 2 Then
                            If newLevel > 3 Then
                                newLevel = 3
                            End If
                        ElseIf modelVersion = 3 Then
                            If newLevel > 4 Then
                                newLevel = 4
                            End If
                        End If

                        ' When any row of this reinforcement type has a cost, entries with cost
                        ' below 1 gain one level and costed entries are set to 2. Example:
                        ' position 1 at version 2 starts at 3 and stays 3 under the cap, and a
                        ' free entry then becomes 4.
                        If foundRelevant = True And topPerformer.Data1(y) < 1 Then
                            If newLevel < 5 Then
                                newLevel = newLevel + 1
                                If newLevel > 5 Then
                                    newLevel = 5
                                End If
                            End If
                        End If

                        If foundRelevant = True And topPerformer.Data1(y) > 0 Then
                            newLevel = 2
                        End If

                        ' These are flag floors. 65 or 66 lifts the level to at least 4, and then
                        ' 64 also lifts it to at least 4. Because those branches take every type
                        ' with 64, 65 or 66, the third branch is reached only through
                        ' SFTypeVar(67) or SFTypeVar(47) equal to 15, which lift it to at least 3.
                        ' Floors only raise, so they can undo the drop to 2 from the cost rule.
                        If data.SFTypeObj(combat).SFTypeVar(65) > 0 Or data.SFTypeObj(combat).SFTypeVar(66) > 0 Then
                            If newLevel < 4 Then
                                newLevel = 4
                            End If
                        ElseIf data.SFTypeObj(combat).SFTypeVar(64) > 0 Or data.SFTypeObj(combat).SFTypeVar(65) > 0 Then
                            If newLevel < 4 Then
                                newLevel = 4
                            End If
                        ElseIf data.SFTypeObj(combat).SFTypeVar(64) > 0 Or data.SFTypeObj(combat).SFTypeVar(67) > 0 Or data.SFTypeObj(combat).SFTypeVar(47) = 15 Then
                            If newLevel < 3 Then
                                newLevel = 3
                            End If
                        Else
                            If newLevel < 2 Then
                                newLevel = 2
                            End If
                        End If
                    End If
                    ' A Theater 2 type with AirAPRule above 15 is marked 1. It counts as 1 for
                    ' highestLevel but is stored as 2 after the clamp below. Other Theater 2 types
                    ' keep their position level.
                    If data.SFTypeObj(combat).Theater = 2 Then
                        If data.SFTypeObj(combat).AirAPRule > 15 Then
                            newLevel = 1
                        End If
                    End If

                    ' highestLevel is taken before the floor of 2. Only rows outside Theater 2 can
                    ' reach 5 here, and only through the cost rule.
                    If newLevel > highestLevel Then
                        highestLevel = newLevel
                    End If

                    ' The stored level is never below 2.
                    If newLevel < 2 Then
                        newLevel = 2
                    End If

                    ai.AddLog("Model ID " & modelId.ToString & ", version " & modelVersion.ToString & ", SFType " & data.SFTypeObj(combat).Name & " gets Quality Level = " & newLevel.ToString & " (combV=" & DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(combat).ToString & ")")
                    ' Written as text into column 9 and into the quality list; the SetData2
                    ' arguments pair column 0 with the SFType id, column 1 with RegimeId and
                    ' column 2 with the level.
                    data.StringListObj(slotRegimeModels).Data(modelRow, 9) = newLevel.ToString
                    data.StringListObj(slotsftypequality).SetData2((0), (modelTypeId), (1), (RegimeId), (2), (newLevel), (True))
                Next
                ' If no entry reached 5, a top entry in Theater 0 gets one more level, capped at
                ' 5. The level is read back from column 9, so it builds on the value just stored.
                If highestLevel < 5 Then
                    modelRow = topPerformer.Id(0)
                    modelId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 0))
                    modelVersion = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 4))
                    modelTypeId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 5))
                    z = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(modelTypeId)

                    If data.SFTypeObj(z).Theater = 0 Then

                        newLevel = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 9))

                        newLevel = newLevel + 1
                        If newLevel > 5 Then
                            newLevel = 5
                        End If

                        data.StringListObj(slotRegimeModels).Data(modelRow, 9) = newLevel.ToString
                        data.StringListObj(slotsftypequality).SetData2((0), (modelTypeId), (1), (RegimeId), (2), (newLevel), (True))
                        ai.AddLog("PUSHED TOP RESULT HIGHER => Model ID " & modelId.ToString & ", version " & modelVersion.ToString & ", SFType " & data.SFTypeObj(z).Name & " gets Quality Level = " & newLevel.ToString)
                    End If

                End If

                ' The same unchanged highestLevel is tested again, and the theater checks keep the
                ' two raises apart. A Theater 2 top entry goes straight to 5, while other theaters
                ' are left alone.
                If highestLevel < 5 Then
                    modelRow = topPerformer.Id(0)
                    modelId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 0))
                    modelVersion = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 4))
                    modelTypeId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 5))
                    z = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(modelTypeId)

                    If data.SFTypeObj(z).Theater = 2 Then

                        newLevel = 5

                        data.StringListObj(slotRegimeModels).Data(modelRow, 9) = newLevel.ToString
                        data.StringListObj(slotsftypequality).SetData2((0), (modelTypeId), (1), (RegimeId), (2), (newLevel), (True))
                        ai.AddLog("PUSHED HIGHER => Model ID " & modelId.ToString & ", version " & modelVersion.ToString & ", SFType " & data.SFTypeObj(z).Name & " gets Quality Level = " & newLevel.ToString)
                    End If
                End If


                ' Final pass over Theater 0 entries: a Data5 minimum set by the rank blocks
                ' overrides a lower stored level. Entries without one hold 0 in Data5 and are
                ' never raised here. Example: stored level 2 with Data5 3 becomes 3.
                For y = 0 To topPerformer.Counter
                    modelRow = topPerformer.Id(y)
                    modelId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 0))
                    modelVersion = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 4))
                    modelTypeId = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 5))
                    z = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(modelTypeId)

                    If data.SFTypeObj(z).Theater = 0 Then

                        newLevel = Val(data.StringListObj(slotRegimeModels).Data(modelRow, 9))

                        If topPerformer.Data5(y) > newLevel Then 'Minimum Quality level required? Override existing Tech Level
                            newLevel = topPerformer.Data5(y)

                            If newLevel < 1 Then
                                newLevel = 1
                            End If

                            If newLevel > 5 Then
                                newLevel = 5
                            End If

                            data.StringListObj(slotRegimeModels).Data(modelRow, 9) = newLevel.ToString
                            data.StringListObj(slotsftypequality).SetData2((0), (modelTypeId), (1), (RegimeId), (2), (newLevel), (True))
                            ai.AddLog("MINIMUM QUALITY LEVEL " & topPerformer.Data5(y).ToString & " => Model ID " & modelId.ToString & ", version " & modelVersion.ToString & ", SFType " & data.SFTypeObj(z).Name & " gets Quality Level = " & newLevel.ToString)
                        End If
                    End If
                Next

            End If
        Next
        ' The log is written once, after every reinforcement type has been processed.
        ai.WriteLog(s3)
    End Sub

End Class
