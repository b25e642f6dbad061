' Spends a regime's stored and newly earned AI points on a series of weighted random purchases:
' progress on a tech, points on a model design project, or research on an OOB type.
' BuyTechModelsOobs first adds income from zone population and regime bp, scaled by the
' AI_Design_Focus band. It runs only on one call in about four, unless the player has super admin
' rights. Each pass of the main loop rebuilds one list of weighted candidates, where Data1 marks
' techs as 1, model types as 2 and OOB types as 3. It then draws one candidate, spends shqCost on
' it and saves the remaining points to the regime keys. The loop ends when the points run out or
' no candidate has a positive weight.
Partial Public Class Shadow_Strategic_AI
    Public Sub BuyTechModelsOobs(ByRef aiEconomic As Shadow_Economic_AI)
        ' Heading for the AI log and the name passed to WriteLog on both exit paths, so each
        ' call's log can be told apart from the other AI routines.
        Dim zzName As String = "8502_AI_BuyTechModelsOobs"

        Dim tmpSL As SimpleStringList
        Dim choicesSL As SimpleList
        Dim weightedModelTypesSL As SimpleList
        Dim tmp_sharedSorting As SimpleList
        Dim unitCombatRatingsSL As SimpleList
        Dim relevantTfsSL As SimpleList
        Dim tmp_oobGenericList As SimpleList
        Dim tmp_oobGenericList_works As SimpleList
        Dim tmp_oobSubSL As SimpleList
        Dim tmp_SLsub As SimpleList
        Dim tmp_oobSubSL2 As SimpleList
        Dim choicesModelSL As SimpleList
        Dim unitGenericSL_works As SimpleList
        Dim poolRandom As System.Random

        Dim id, counter, counter2, counter3, counter4, counter5, subCounter As Integer
        Dim econScore, artScore, offScore, defScore As Integer
        Dim shqLevelNeeded, resGood1, resGood2, militaryPoints As Integer
        Dim genericId, completeVar, reinforces, wp1, ptsOnHand, id1, reinfId As Integer
        Dim totalAiPoints, shqOobProductionW, startAiPoints As Integer
        Dim modelTypeId, modelOffensive, modelDefensive, modelShqStage, tmpGeneric As Integer
        Dim score, researchDone, researchNeeded As Integer
        Dim shqBestStage, foundNr, AI_Design_Focus, colNr As Integer
        Dim n, m, p, p2, genCol, subLoop As Integer
        Dim existingSearchCompletion As Integer
        Dim tmp, tmp2, tmp3, tmp4, tmp5, tmp6, tmp7 As Integer
        Dim maxWeight, popCounter, orResult, oobCost, oobsOwned As Integer
        Dim averageWeight, averageTechWeight As Integer
        Dim weightBeforeModels, weightAfterModels, weightBeforeOobs, weightAfterOobs As Integer
        Dim groupTotal, tmpQty As Integer
        Dim techId, techWeight, lastProgress As Integer
        Dim bestVersion, bestVersionId, modelWeight, failedVersionId, failedRound, bestReinforces, retryDelay As Integer
        Dim startRound, sfTypeIdNr, sfTypeNr, modelCategory, modelKind, baseWeight As Integer
        Dim armorHistory, tech303, tech308, tech59, tech9, tech43, weaponHistory, tech307, laserHistory As Integer
        Dim comm_Lvl, comm_ProtonGunned, commHistory, commHistory98, modelTypeCheck, rankWeight As Integer
        Dim ownedCount, expansionScore, unificationScore, militaryScore As Integer
        Dim simplestOob, oobMod As Integer
        Dim factor26, factor37, factor38, factor28, factor27, factor34, factor29, factor30, factor44, factor30b As Integer
        Dim shqCost As Integer
        Dim choice1, choice2, choice3, choice4, choice5, choice6, choice7 As Integer
        Dim gainedPts, pickedTechId, pickedModelTypeId, oobTypeId, tmpCompletion As Integer
        Dim cuttingFirstId, cuttingVersion, cuttingId, cheapFirstId, cheapVersion, cheapId As Integer
        Dim newId, firstCount, projectId, newVersion, modelCost, previousVersion, oobRow As Integer

        Dim continuePurchases, isOffTurn, doublePool, isAirEnabled As Boolean
        Dim inExecution, isTooOutdated, inProgress, noNextGen, upgradeAvailable, exitCritCore, cutting As Boolean

        Dim modelNeedRatio, oobNeedRatio, airWeight, modelWeightMod, oobGenericList_overall_AI_Score, oobWeightMod As Single

        Dim oobName, tmpStr, oobLogic, modelLogic, subStr, tmpOr, modelName, aiTechLogic As String

        Dim dataList_SfType_KillPct() As Integer
        Dim oobModelTypeGenerics(,) As Integer

        ' Cache of logic string results. Each key is a logic string, and its weight holds what
        ' CheckLogicStringStart returned for it. A string is therefore evaluated once per cache
        ' lifetime. The cache is replaced after a new model is created, because that can change
        ' the outcome of the conditions.
        tmpSL = New SimpleStringList

        ' Each call starts a fresh log, so the written log only covers this purchase session.
        Me.ai.ClearLog()
        Me.ai.AddLog("")
        Me.ai.AddLog(zzName)
        Me.ai.AddLog("")

        ' Reads the design focus from the game keys row whose id is 42, column 2. The bands below
        ' 10, 10 to 19, 20 to 29 and 30 and up pick the income multipliers below and decide how
        ' often the tech boosts further down apply.
        AI_Design_Focus = Val(Me.data.StringListObj(slotGameKeys).GetData(0, 42, 2))
        weightedModelTypesSL = New SimpleList
        shqBestStage = 0

        'Preliminaries
        '1.)Calc AI Points
        For n = 0 To ShqList.Counter
            ' shqBestStage is the highest Data1 value in ShqList, or 0 if the list is empty. It
            ' gates tech and model eligibility, the catch-up boosts and the cap on how many OOB
            ' generics may be owned.
            If ShqList.Data1(n) > shqBestStage Then shqBestStage = ShqList.Data1(n)
        Next

        ' Production of item 4 plus a tenth of its stock, rounded. For example, production 3 and
        ' quantity 25 give 3 + CInt(2.5) = 3 + 2 = 5, since CInt rounds half to even. This value
        ' gates the two late tech boost groups, which need more than 2 and more than 5.
        shqOobProductionW = aiEconomic.itemProduction(4)
        shqOobProductionW += CInt(aiEconomic.itemQty(4) / 10)

        ' The balance starts from the aiPoints saved in the regime keys. These are the points left
        ' over from earlier calls, including calls that returned early on an off turn.
        totalAiPoints = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "aiPoints", 2)))

        'Pop modifier
        For n = 0 To data.StringListObj(slotZones).Length
            ' Zone rows give the zone id in column 0 and the owner regime in column 8. Column 6
            ' must be positive for the zone to count. The zone's pop and worker keys are both
            ' added to popCounter.
            id = Val(data.StringListObj(slotZones).Data(n, 0))
            wp1 = Val(data.StringListObj(slotZones).Data(n, 6))
            id1 = Val(data.StringListObj(slotZones).Data(n, 8))
            If id1 = RegimeId Then
                If wp1 > 0 Then
                    tmp = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, id, 1, "pop", 2)))
                    tmp += CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, id, 1, "worker", 2)))
                    popCounter += tmp
                End If
            End If
        Next

        ' The square root is rounded on assignment to Integer. This makes income grow slowly with
        ' population: 900 people give 30 and 3600 give 60.
        tmp2 = Math.Sqrt(popCounter)

        ' tmp3 is the regime's bp key. The bands below turn it into the second part of this call's
        ' income.
        tmp3 = Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "bp", 2))

        ' Worked example on the 212 and up branch with pop 900 (tmp2 = 30) and bp 200. Focus 15
        ' gives tmp2 = 7.5, which rounds to 8, and tmp3 = 200 + 20 = 220, so 228 points are added.
        ' Focus 5 gives tmp2 = 8 and tmp3 = 132. Focus 30 or more keeps tmp2 at 30 and makes tmp3
        ' = 200 + 240 = 440.
        Select Case CInt(Val(data.Designer))
            Case Is >= 212
                Select Case AI_Design_Focus
                    Case Is < 10
                        tmp2 /= 4
                        tmp3 *= 0.66
                    Case Is < 20
                        tmp2 /= 4
                        tmp3 += CInt(tmp3 * 0.1)
                    Case Is < 30
                        tmp2 /= 2
                        tmp3 += CInt(tmp3 * 0.5)
                    Case Else
                        tmp2 = tmp2
                        tmp3 += CInt(tmp3 * 1.2)
                End Select
            ' On the other branch, focus 20 to 29 doubles bp and then adds focus/40 of the doubled
            ' value. For example, bp 200 at focus 25 gives 400 + CInt(400 * 25 / 40) = 650. Focus
            ' 30 or more first adds 150 percent and then the same focus share.
            Case Else
                Select Case AI_Design_Focus
                    Case Is < 10
                        tmp2 /= 4
                        tmp3 *= 0.66
                    Case Is < 20
                        tmp2 /= 2
                        tmp3 += CInt(tmp3 * 0.5)
                    Case Is < 30
                        tmp3 += (tmp3 * 1)
                        tmp3 += CInt(tmp3 * AI_Design_Focus / 40)
                    Case Else
                        tmp2 = tmp2 * 1.5
                        tmp3 += CInt(tmp3 * 1.5)
                        tmp3 += CInt(tmp3 * AI_Design_Focus / 40)
                End Select
        End Select

        ' startAiPoints freezes the balance including this call's income. shqCost is later sized
        ' from it, so the spend per purchase stays fixed while totalAiPoints shrinks.
        totalAiPoints += tmp3
        totalAiPoints += tmp2
        startAiPoints = totalAiPoints

        Me.ai.AddLog("totalPop= " & popCounter.ToString)
        Me.ai.AddLog("aiPoints increase = " & tmp2.ToString)
        Me.ai.AddLog("aiPoints = " & totalAiPoints.ToString)
        Me.ai.AddLog("Best SHQ stage = " & shqBestStage.ToString)

        '2.)Is it the right time to buy items for AI to save time?
        isOffTurn = False
        ' Time slicing. With GameID 2000, Turn 3 and Round 10, tmp = CInt(2 * 3) + 10 = 16, and 16
        ' Mod 4 = 0, so purchases run. Round 11 gives 17 Mod 4 = 1, so the call only banks its
        ' points. Which rounds run depends on GameID and Turn.
        tmp = CInt(((data.GameID) / 1000) * data.Turn)
        tmp += data.Round
        If tmp Mod 4 > 0 Then
            isOffTurn = True
        End If
        ' Super admin rights override the time slicing, so every call buys.
        If DrawMod.TGame.SuperAdminRights Then
            isOffTurn = False
        End If

        If isOffTurn = True Then
            Me.ai.AddLog(" ")
            Me.ai.AddLog("---- Not this turn to save time! ---- saving aiPoints for next turn ----")
            ' The saved value already includes this call's income. Skipped calls therefore
            ' accumulate points: three off turns earning 100 each leave 300 more for the next call
            ' that buys.
            data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "aiPoints", 2, totalAiPoints, True)
            Me.ai.WriteLog(zzName)
            Return
        End If

        ' Writes this regime and the current round into the flag instructions list. Its ID is
        ' passed to every CheckLogicStringStart and ExecSetLogic call below, so these entries must
        ' be set before any logic string is checked.
        data.StringListObj(slotFlagInstructions).SetData(0, "REGIMEID", 1, RegimeId, True)
        data.StringListObj(slotFlagInstructions).SetData(0, "SOURCEREGIMEID", 1, RegimeId, True)
        data.StringListObj(slotFlagInstructions).SetData(0, "ROUND", 1, data.Round, True)

        'loop until aipoints run out
        continuePurchases = True 'Must start true

        ' The reinforcement choice list is built once per call. Each pass only clones it, so the
        ' OOB scoring reads the same preferences throughout the call.
        choicesSL = GetWeightedReinfLists(True, False)

        ' Each pass rebuilds every weight from scratch, because the previous purchase may have
        ' raised a tech's progress, finished a model project or started OOB research.
        ' continuePurchases is cleared here and set again only if the pass finds candidates.
        While totalAiPoints > 0 And continuePurchases
            Me.ai.AddLog("")
            Me.ai.AddLog("Assign weights...")
            continuePurchases = False

            weightedModelTypesSL = New SimpleList

            'weight each tech
            For n = 0 To data.StringListObj(slotTechType).Length
                ' Tech rows give the id in column 0, the name in column 1, the kind in column 2,
                ' the cost in column 6 and the logic string in column 7. The requirement tech is
                ' in column 10, the scores in columns 11 to 15, the SHQ stage in column 16 and the
                ' resource goods in columns 17 and 18.
                techId = Val(data.StringListObj(slotTechType).Data(n, 0))
                techWeight = 100

                If techId = 350 Then
                    n = n
                End If

                ' tmp is the inclusion flag. It stays 1 unless the tech is already at 100 or more,
                ' its kind is 3, or a requirement fails. Only techs with tmp = 1 enter the
                ' weighted list.
                tmp = 1
                If techId = 336 Then
                    tmp = tmp
                End If

                If techId > 0 Then
                    ' The regime's progress on a tech is column 2 of its slotRegimeTech row. A
                    ' value of 100 or more counts as owned everywhere in this routine.
                    tmp2 = Val(data.StringListObj(slotRegimeTech).GetData2(0, techId, 1, RegimeId, 2))
                    If tmp2 >= 100 Then
                        'already got tech... do not need to buy again
                        tmp = 0
                    Else
                        id = Val(data.StringListObj(slotRegimeTech).GetData2(0, techId, 1, RegimeId, 2))
                        ' id holds the current progress, counter the column 6 cost and counter2
                        ' the kind. Kind 1 techs are later weighted by progress relative to cost.
                        ' Other kinds are weighted by progress as a percentage.
                        counter = Val(data.StringListObj(slotTechType).GetData(0, techId, 6))
                        counter2 = Val(data.StringListObj(slotTechType).GetData(0, techId, 2))
                        If techId = 336 And shqLevelNeeded < 1 Then
                            shqLevelNeeded = 6
                        End If
                        If techId = 335 And shqLevelNeeded < 1 Then
                            shqLevelNeeded = 6
                        End If
                        If techId = 331 And shqLevelNeeded < 1 Then
                            shqLevelNeeded = 6
                        End If
                        If techId = 333 And shqLevelNeeded < 1 Then
                            shqLevelNeeded = 6
                        End If
                        If techId = 334 And shqLevelNeeded < 1 Then
                            shqLevelNeeded = 6
                        End If
                        If techId = 321 And shqLevelNeeded < 1 Then
                            shqLevelNeeded = 6
                        End If

                        If techId = 321 Then
                            tmp = tmp
                        End If

                        If counter2 = 2 Then
                            counter2 = counter2
                        End If

                        ' Kind 3 techs are never bought here. Kinds above 3 skip the whole
                        ' requirement and score block and reach the final weighting with base
                        ' weight 100.
                        If counter2 = 3 Then
                            tmp = 0
                        ElseIf counter2 < 3 Then
                            'to be able to buy this tech, does it have any requirement tech?
                            counter3 = Val(data.StringListObj(slotTechType).GetData(0, techId, 10))
                            ' The logic string in column 7 and the SHQ stage in column 16 are read
                            ' here. Both are checked below, but only after the requirement tech
                            ' passes.
                            subStr = data.StringListObj(slotTechType).GetData(0, techId, 7)
                            shqLevelNeeded = Val(data.StringListObj(slotTechType).GetData(0, techId, 16)) 'shqLevelNeeded

                            tmp2 = 1
                            ' A requirement tech with progress below 1 blocks the tech. Progress
                            ' of exactly 2 halves its weight. Any other value leaves the weight
                            ' unchanged.
                            If counter3 > 0 Then
                                tmp3 = Val(data.StringListObj(slotRegimeTech).GetData2(0, counter3, 1, RegimeId, 2))
                                If tmp3 < 1 Then
                                    tmp2 = 0
                                ElseIf tmp3 = 1 Then
                                    tmp2 = tmp2
                                ElseIf tmp3 = 2 Then
                                    tmp2 = tmp2
                                    techWeight /= 2
                                End If
                            End If

                            If tmp2 > 0 Then
                                ' A non-empty logic string replaces tmp2 with its cached or
                                ' freshly computed result. A result of 0 blocks the tech, just
                                ' like a missing requirement.
                                If subStr.Length > 0 Then
                                    foundNr = tmpSL.FindNr(subStr, -1, -1, -1, -1, -1)
                                    If foundNr > -1 Then tmp2 = tmpSL.Weight(foundNr) Else tmp2 = DrawMod.TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, subStr, 0, Nothing) : tmpSL.Add(subStr, tmp2, 0, 0, 0, 0, 0, True, False)
                                End If
                                ' Example with shqBestStage 4. A tech needing stage 7 or more is
                                ' blocked, stage 6 divides the weight by 9, and stage 5 divides it
                                ' by 3. Stage 4 or less is unchanged. A kind 1 tech with no stage
                                ' set is divided by 9 instead.
                                If shqLevelNeeded > 0 Then
                                    If shqLevelNeeded > shqBestStage + 2 Then
                                        tmp2 = 0
                                    ElseIf shqLevelNeeded > shqBestStage + 1 Then
                                        techWeight /= 9
                                    ElseIf shqLevelNeeded > shqBestStage + 0 Then
                                        techWeight /= 3
                                    End If
                                ElseIf counter2 = 1 Then
                                    techWeight /= 9
                                End If
                            End If

                            ' Blocked techs get tmp = 0, and the final weighting and Add are
                            ' skipped. techId is also zeroed so that none of the id-specific
                            ' boosts below match.
                            If tmp2 = 0 Then
                                tmp = 0
                                techId = 0
                            Else
                                ' Kind 1 techs gain weight in proportion to progress over cost.
                                ' For example, progress 50 on cost 200 adds CInt(100 * 50 / 200) =
                                ' 25 percent.
                                If counter2 = 1 And counter > 0 Then
                                    techWeight += CInt(techWeight * id / counter)
                                End If

                                subCounter = Val(data.StringListObj(slotTechType).GetData(0, techId, 11))
                                econScore = Val(data.StringListObj(slotTechType).GetData(0, techId, 12))
                                artScore = Val(data.StringListObj(slotTechType).GetData(0, techId, 13))
                                offScore = Val(data.StringListObj(slotTechType).GetData(0, techId, 14))
                                defScore = Val(data.StringListObj(slotTechType).GetData(0, techId, 15))
                                resGood1 = Val(data.StringListObj(slotTechType).GetData(0, techId, 17)) 'resource good
                                resGood2 = Val(data.StringListObj(slotTechType).GetData(0, techId, 18)) 'resource good

                                ' Columns 19 and 21 are read only when the table is wide enough,
                                ' so narrower tech tables still work, with no OR logic and
                                ' militaryPoints of 0.
                                militaryPoints = 0
                                If data.StringListObj(slotTechType).Width >= 21 Then militaryPoints = Val(data.StringListObj(slotTechType).GetData(0, techId, 21))

                                tmpOr = ""
                                If data.StringListObj(slotTechType).Width >= 19 Then tmpOr = data.StringListObj(slotTechType).GetData(0, techId, 19)
                                ' Each score scales the weight by 10 times the matching path
                                ' percentage times the score percentage. For example, weight 100,
                                ' econScore 50 and pathTech_Economy 60 add CInt(100 * 10 * 0.6 *
                                ' 0.5) = 300, giving 400.
                                If subCounter > 0 Then
                                    techWeight += CInt(techWeight * 10 * (pathTech_Military / 100) * (subCounter / 100))
                                End If
                                If econScore > 0 Then
                                    techWeight += CInt(techWeight * 10 * (pathTech_Economy / 100) * (econScore / 100))
                                End If
                                If artScore > 0 Then
                                    techWeight += CInt(techWeight * 10 * (pathTech_Artillery / 100) * (artScore / 100))
                                End If
                                If offScore > 0 Then
                                    techWeight += CInt(techWeight * 10 * (pathWar_Offensive / 100) * (offScore / 100))
                                End If
                                If defScore > 0 Then
                                    techWeight += CInt(techWeight * 10 * (pathWar_Defensive / 100) * (defScore / 100))
                                End If
                                ' When a tech has several score types, the boosts above would
                                ' stack. The loop divides by 2 for the first score type and by 3
                                ' for each further one, so three types divide by 18. A tech with
                                ' no score at all is tripled instead.
                                If subCounter < 1 And econScore < 1 And artScore < 1 And offScore < 1 And defScore < 1 Then
                                    'instead of spending on tech with no score type give a 3x base rate
                                    techWeight *= 3
                                Else
                                    counter4 = 0
                                    If subCounter > 0 Then counter4 += 1
                                    If econScore > 0 Then counter4 += 1
                                    If artScore > 0 Then counter4 += 1
                                    If offScore > 0 Then counter4 += 1
                                    If defScore > 0 Then counter4 += 1

                                    For counter5 = 1 To counter4
                                        If counter5 = 1 Then
                                            techWeight /= 2
                                        Else
                                            techWeight /= 3
                                        End If
                                    Next
                                End If
                                ' For the first resource good, a need plus minimum production at
                                ' or below 90 percent of production divides the weight by 10. A
                                ' need above 130 percent multiplies it by 5.
                                If resGood1 > 0 Then
                                    If aiEconomic.itemNeed(resGood1) + aiEconomic.GetMinimumProdForShortageCalcs(resGood1) <= 0.9 * aiEconomic.itemProduction(resGood1) Then 'means that the res is NOT short
                                        techWeight /= 10
                                    ElseIf aiEconomic.itemNeed(resGood1) + aiEconomic.GetMinimumProdForShortageCalcs(resGood1) > 1.3 * aiEconomic.itemProduction(resGood1) Then
                                        techWeight *= 5
                                    End If
                                End If
                                ' The second resource good uses the opposite sense. Need at or
                                ' above 85 percent of production divides the weight by 10, and
                                ' need below 62 percent multiplies it by 5.
                                If resGood2 > 0 Then
                                    If aiEconomic.itemNeed(resGood2) + aiEconomic.GetMinimumProdForShortageCalcs(resGood2) >= 0.85 * aiEconomic.itemProduction(resGood2) Then
                                        techWeight /= 10
                                    ElseIf aiEconomic.itemNeed(resGood2) + aiEconomic.GetMinimumProdForShortageCalcs(resGood2) < 0.62 * aiEconomic.itemProduction(resGood2) Then
                                        techWeight *= 5
                                    End If
                                End If

                                ' Column 19 holds an extra logic string, cached the same way. A
                                ' positive result multiplies the weight by 5, and a zero result
                                ' leaves it unchanged rather than blocking the tech.
                                If tmpOr.Length > 0 Then
                                    foundNr = tmpSL.FindNr(tmpOr, -1, -1, -1, -1, -1)
                                    If foundNr > -1 Then
                                        orResult = tmpSL.Weight(foundNr)
                                    Else
                                        orResult = DrawMod.TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, tmpOr, 0, Nothing)
                                        tmpSL.Add(tmpOr, orResult, 0, 0, 0, 0, 0, True, False)
                                    End If

                                    If orResult > 0 Then
                                        techWeight *= 5
                                    End If
                                End If

                                ' Only with air enabled, militaryPoints codes 1 to 4 scale the
                                ' weight by one of the Air_Economical percentages, where code 4
                                ' takes the larger of two. Any other value, including 0, skips
                                ' this scaling.
                                If Me.ai.game.EventRelatedObj.Helper_AirEnabled() = True Then
                                    If militaryPoints = 1 Then
                                        techWeight = techWeight * Air_Economical_AirBased / 100
                                    ElseIf militaryPoints = 2 Then
                                        techWeight = techWeight * Air_Economical_RocketBased / 100
                                    ElseIf militaryPoints = 3 Then
                                        techWeight = techWeight * Air_Economical_ThopterBased / 100
                                    ElseIf militaryPoints = 4 Then
                                        techWeight = techWeight * System.Math.Max(Air_Economical_AirBased, Air_Economical_RocketBased) / 100
                                    End If

                                    ' The aircraft share bands are checked in this order: below 10
                                    ' gives x1, 10 to 17 gives x1.5, above 26 gives x2, and 18 to
                                    ' 26 falls to the Else with x2.5. Then a tech with
                                    ' militaryPoints is dropped to 0 when Air_Yes is False.
                                    If militaryPoints > 0 Then
                                        If Air_Aircraft_AsPercentage_Of_Land < 10 Then
                                            techWeight *= 1
                                        ElseIf Air_Aircraft_AsPercentage_Of_Land < 18 Then
                                            techWeight = techWeight * 1.5
                                        ElseIf Air_Aircraft_AsPercentage_Of_Land > 26 Then
                                            techWeight *= 2
                                        Else
                                            techWeight = techWeight * 2.5
                                        End If
                                    End If

                                    If militaryPoints > 0 And Air_Yes = False Then
                                        techWeight = 0
                                    End If
                                End If

                                If data.Turn = 4 And techId = 302 Then tmp = tmp

                                ' And binds tighter than Or. The boosts apply when focus is at
                                ' least 20, or when focus is at least 10 and a roll from 0 to 99
                                ' exceeds 50, which happens 49 times in 100.
                                If AI_Design_Focus >= 10 And DrawMod.RandyNumber.Next(0, 100) > 50 Or AI_Design_Focus >= 20 Then
                                    If techId = 21 Then
                                        ' Each boost adds a flat amount and then multiplies. A
                                        ' tech weighted 50 becomes (50 + 500) * 10 = 5500, so even
                                        ' weakly weighted techs in these groups dominate the draw.
                                        techWeight += 250
                                        techWeight *= 5
                                    End If
                                    If techId = 43 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 302 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 303 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 308 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 45 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 322 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 323 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 310 Then
                                        techWeight += 500
                                        techWeight *= 15
                                    End If
                                    If techId = 59 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 60 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 101 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If
                                    If techId = 111 Then
                                        techWeight += 500
                                        techWeight *= 10
                                    End If

                                    If techId = 67 Then
                                        techWeight += 200
                                        techWeight *= 4
                                    End If
                                    If techId = 66 Then
                                        techWeight += 200
                                        techWeight *= 4
                                    End If
                                    If techId = 57 Then
                                        techWeight += 200
                                        techWeight *= 4
                                    End If
                                    If techId = 54 Then
                                        techWeight += 200
                                        techWeight *= 4
                                    End If
                                    If techId = 116 Then
                                        techWeight += 200
                                        techWeight *= 4
                                    End If
                                    If techId = 115 Then
                                        techWeight += 200
                                        techWeight *= 4
                                    End If
                                    If techId = 306 Then
                                        techWeight += 100
                                        techWeight *= 8
                                    End If
                                    ' The next groups also require shqBestStage of 5, 6 or 7, and
                                    ' the last two need shqOobProductionW above 2 or above 5.
                                    If shqBestStage >= 5 And AI_Design_Focus >= 10 Then
                                        If techId = 103 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 132 Then
                                            techWeight += 500
                                            techWeight *= 30
                                        End If
                                    End If
                                    If shqBestStage >= 6 And AI_Design_Focus >= 10 And shqOobProductionW > 2 Then
                                        If techId = 318 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 320 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 321 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                    End If
                                    If shqBestStage >= 7 And AI_Design_Focus >= 10 And shqOobProductionW > 5 Then
                                        If techId = 314 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 315 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 317 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 131 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 336 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 335 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 331 Then
                                            techWeight += 500
                                            techWeight *= 10
                                        End If
                                        If techId = 333 Then
                                            techWeight += 300
                                            techWeight *= 3
                                        End If
                                        If techId = 334 Then
                                            techWeight += 100
                                            techWeight *= 2
                                        End If
                                    End If

                                    ' Catch-up for techs whose SHQ stage lies well below the best
                                    ' stage reached. A gap of 3 or more gives x5, 2 gives x3 and 1
                                    ' gives x1.5. This is applied inside the boost condition only.
                                    If shqLevelNeeded > 0 And shqBestStage > 0 Then
                                        If shqBestStage - shqLevelNeeded >= 3 Then
                                            techWeight *= 5
                                        ElseIf shqBestStage - shqLevelNeeded >= 2 Then
                                            techWeight *= 3
                                        ElseIf shqBestStage - shqLevelNeeded >= 1 Then
                                            techWeight = techWeight * 1.5
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If 'tech known
                End If

                'weighting
                If tmp = 1 Then
                    ' The weight is scaled by 25 and then blended: 33 percent stays fixed and 66
                    ' percent follows pathEco_American. For example, 100 becomes 2500, and with
                    ' pathEco_American 50 this gives 825 + 825 = 1650.
                    techWeight *= 25
                    techWeight = CInt(techWeight * 0.33) + CInt(techWeight * 0.66 * pathEco_American / 100)
                    ' For kind 1 techs the multipliers stack. With weight 1650, progress 60 and
                    ' cost 100, the weight becomes 165 + 891 = 1056. Progress above 20, 25 and 50
                    ' then multiplies by 2, 3 and 4, and any progress above 0 by 3, giving 76032.
                    ' Unstarted techs are halved.
                    If counter2 = 1 And counter > 0 Then
                        techWeight = CInt(techWeight * 0.1) + CInt(techWeight * 0.9 * id / counter)
                        If id > counter / 5 Then techWeight *= 2
                        If id > counter / 4 Then techWeight *= 3
                        If id > counter / 2 Then techWeight *= 4
                        If id > CInt(counter / 1.5) Then techWeight *= 2
                        If id > 0 Then techWeight *= 3
                        If id = 0 Then
                            techWeight /= 2
                        End If
                    Else
                        ' For other kinds, each of the four passes keeps about (100 - progress)
                        ' percent. At progress 50, 1650 falls to 833, 420, 212 and then 107. The
                        ' divisions below then take it through 27, 9 and 2 to 0, so
                        ' removeWeight0orLower drops the tech. Above 90 the weight is fixed at 2.
                        lastProgress = id
                        techWeight = CInt(techWeight * 0.01) + CInt(techWeight * 0.99 * (100 - id) / 100)
                        techWeight = CInt(techWeight * 0.01) + CInt(techWeight * 0.99 * (100 - id) / 100)
                        techWeight = CInt(techWeight * 0.01) + CInt(techWeight * 0.99 * (100 - id) / 100)
                        techWeight = CInt(techWeight * 0.01) + CInt(techWeight * 0.99 * (100 - id) / 100)

                        techWeight /= 4
                        If id > 10 Then techWeight /= 3
                        If id > 25 Then techWeight /= 4
                        If id > 40 Then techWeight /= 6
                        If id > 55 Then techWeight /= 6
                        If id > 70 Then techWeight /= 8
                        If id > 80 Then techWeight /= 8
                        If id > 90 Then techWeight = 2

                        ' A low SHQ stage makes these percentage techs rarer. Stage 3 or lower
                        ' divides by 16, and stages 4, 5 and 6 divide by 8, 4 and 2. Stage 7 and
                        ' up is unchanged.
                        If shqBestStage <= 3 Then
                            techWeight /= 16
                        ElseIf shqBestStage <= 4 Then
                            techWeight /= 8
                        ElseIf shqBestStage <= 5 Then
                            techWeight /= 4
                        ElseIf shqBestStage <= 6 Then
                            techWeight /= 2
                        End If
                    End If

                    Me.ai.AddLog("TECH " & data.StringListObj(slotTechType).GetData(0, techId, 1) & "' (id " & techId.ToString & ") gets weight: " & techWeight.ToString)

                    ' Data1 = 1 marks the entry as a tech, which the draw below uses to route the
                    ' purchase.
                    weightedModelTypesSL.Add(techId, techWeight, 1, 0, 0, 0, 0, False, False)
                End If
            Next

            ' weightBeforeModels is the tech total plus 10. The model normalization below measures
            ' the model types' added weight against it, and the extra 10 keeps the base positive.
            averageTechWeight = weightedModelTypesSL.totalWeight() / Math.Max(1, weightedModelTypesSL.Counter + 1)
            weightBeforeModels = weightedModelTypesSL.totalWeight() + 10

            ' The unit scan builds two shares for the model aging below. unitCombatRatingsSL holds
            ' each model version's share of weighted combat strength, and relevantTfsSL holds each
            ' unit group's share.
            unitCombatRatingsSL = New SimpleList
            relevantTfsSL = New SimpleList
            isAirEnabled = DrawMod.TGame.EventRelatedObj.Helper_AirEnabled()
            tmp5 = 0
            tmp6 = 0
            groupTotal = 0
            tmpQty = 0
            ' Per SF type cache of the strength factor. A value below 1 means not yet computed,
            ' which works because every computed value is at least 1.
            ReDim dataList_SfType_KillPct(data.SFTypeCounter + 100)

            For n = 0 To data.UnitCounter
                ' Only units of the regime whose turn it is, with PreDef -1, are counted.
                If data.UnitObj(n).Regime = data.Turn And data.UnitObj(n).PreDef = -1 Then
                    For m = 0 To data.UnitObj(n).SFCount
                        tmp = data.UnitObj(n).SFList(m)
                        tmp2 = data.SFObj(tmp).Type
                        tmp3 = data.SFObj(tmp).Qty
                        ' tmp4 is the SF type's SFTypeVar(81). It keys the combat rating, which is
                        ' later looked up with a regime model id (bestVersionId). SF types with 0
                        ' there are left out of both shares.
                        tmp4 = data.SFTypeObj(tmp2).SFTypeVar(81)

                        ' The factor is sqrt(combat score * production cost score), scaled by
                        ' KillPercent, with each score floored at 1. For example, scores 400 and
                        ' 100 give sqrt(40000) = 200, and KillPercent 50 gives 100.
                        If dataList_SfType_KillPct(tmp2) < 1 Then
                            tmp7 = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(tmp2)
                            If tmp7 < 1 Then tmp7 = 1
                            dataList_SfType_KillPct(tmp2) = tmp7
                            tmp7 = DrawMod.TGame.HandyFunctionsObj.GetSFTypeProdCostScore(tmp2)
                            If tmp7 < 1 Then tmp7 = 1
                            dataList_SfType_KillPct(tmp2) *= tmp7
                            dataList_SfType_KillPct(tmp2) = System.Math.Sqrt(dataList_SfType_KillPct(tmp2))
                            dataList_SfType_KillPct(tmp2) = dataList_SfType_KillPct(tmp2) * data.SFTypeObj(tmp2).KillPercent / 100
                            If 1 > dataList_SfType_KillPct(tmp2) Then dataList_SfType_KillPct(tmp2) = 1
                        End If

                        ' The quantity is multiplied by 1 + factor, so 10 men of a type with
                        ' factor 100 count as 1010.
                        tmp3 *= 1 + dataList_SfType_KillPct(tmp2)

                        ' The unit group share uses the strength before the air boost. Only the
                        ' combat rating share sees the boost below.
                        If tmp4 > 0 Then
                            groupTotal += tmp3
                            relevantTfsSL.AddWeight(data.SFTypeObj(tmp2).UnitGroup, tmp3, 0, 0, 0, 0, 0, True, False, False)

                            ' Air SF types are doubled and then gain x1.2 for each of the round
                            ' thresholds 30, 50, 80 and 120 not yet passed. Then min(4, pct/8) and
                            ' min(1, pct/8) apply. With pct 16 and round 40, 1010 becomes 2020,
                            ' then rounds to 2424, 2909 and 3491, then x2 and x1 give 6982.
                            If data.SFTypeObj(tmp2).Theater = 2 And isAirEnabled Then
                                tmp3 *= 2
                                If DrawMod.TGame.Data.Round < 30 Then tmp3 = tmp3 * 1.2
                                If DrawMod.TGame.Data.Round < 50 Then tmp3 = tmp3 * 1.2
                                If DrawMod.TGame.Data.Round < 80 Then tmp3 = tmp3 * 1.2
                                If DrawMod.TGame.Data.Round < 120 Then tmp3 = tmp3 * 1.2
                                tmp3 = tmp3 * Math.Min(4, (Air_Aircraft_AsPercentage_Of_Land / 8))
                                tmp3 = tmp3 * Math.Min(1, (Air_Aircraft_AsPercentage_Of_Land / 8))
                            End If

                            unitCombatRatingsSL.AddWeight(tmp4, tmp3, 0, 0, 0, 0, 0, True, False, False)
                            tmp5 += tmp3
                        End If
                    Next
                End If
            Next

            ' Both lists are converted to percentages of their totals, so later thresholds such as
            ' 66, 33 and 10 read as a percentage of the army.
            If tmp5 > 0 Then
                For n = 0 To unitCombatRatingsSL.Counter
                    unitCombatRatingsSL.Weight(n) = 100 * unitCombatRatingsSL.Weight(n) / tmp5
                Next
            End If

            If groupTotal > 0 Then
                For n = 0 To relevantTfsSL.Counter
                    relevantTfsSL.Weight(n) = 100 * relevantTfsSL.Weight(n) / groupTotal
                Next
            End If

            'clean up model projects
            For m = data.StringListObj(slotRegimeModels).Length To 0 Step -1
                ' The rows are walked backwards so that RemoveRow does not shift rows still to be
                ' visited. The columns are id, model type, regime, version, reinforces, the linked
                ' id in column 6, points on hand, points needed and the notes in column 11.
                counter2 = Val(data.StringListObj(slotRegimeModels).Data(m, 2))
                If counter2 = RegimeId Then
                    id = Val(data.StringListObj(slotRegimeModels).Data(m, 0))
                    counter = Val(data.StringListObj(slotRegimeModels).Data(m, 1))
                    completeVar = Val(data.StringListObj(slotRegimeModels).Data(m, 4))
                    reinforces = Val(data.StringListObj(slotRegimeModels).Data(m, 5))
                    wp1 = Val(data.StringListObj(slotRegimeModels).Data(m, 6)) 'next generation
                    ptsOnHand = Val(data.StringListObj(slotRegimeModels).Data(m, 7)) 'pts. on hand
                    id1 = Val(data.StringListObj(slotRegimeModels).Data(m, 8)) 'pts. needed
                    subCounter = Val(data.StringListObj(slotRegimeModels).Data(m, 11))

                    ' Three kinds of rows are deleted. The first has negative points with nothing
                    ' needed. The second is finished with no reinforces, unless column 11 holds a
                    ' failure marker of 1000 or more. The third links through column 6 to an id
                    ' that no longer exists.
                    If ptsOnHand < 0 And id1 < 1 Then
                        'clean up error
                        data.StringListObj(slotRegimeModels).RemoveRow(m)
                    ElseIf ptsOnHand >= id1 And reinforces < 1 Then
                        If subCounter < 1000 Then
                            data.StringListObj(slotRegimeModels).RemoveRow(m)
                        End If
                    ElseIf wp1 > 0 And data.StringListObj(slotRegimeModels).FindRow(0, wp1) = -1 Then
                        data.StringListObj(slotRegimeModels).RemoveRow(m)
                    End If
                End If
            Next

            'weight each model type
            For n = 0 To data.StringListObj(slotModelTypes).Length
                ' Model type rows give the id in column 0, the name in column 1, the logic in
                ' column 6 and the offensive and defensive scores in columns 18 and 19. The SHQ
                ' stage is in column 20, the category and kind in columns 4 and 5, and the
                ' reinforcement library entry in column 9.
                modelName = data.StringListObj(slotModelTypes).Data(n, 1)
                modelTypeId = Val(data.StringListObj(slotModelTypes).Data(n, 0))
                modelOffensive = Val(data.StringListObj(slotModelTypes).Data(n, 18))
                modelDefensive = Val(data.StringListObj(slotModelTypes).Data(n, 19))
                modelShqStage = Val(data.StringListObj(slotModelTypes).Data(n, 20))
                If modelTypeId = 21 And data.Turn = 4 Then
                    modelTypeId = modelTypeId
                End If
                If modelTypeId = 132 And data.Turn = 4 Then
                    modelTypeId = modelTypeId
                End If

                ' Each model type starts at base weight 1000 with no state set. modelWeight is
                ' Integer, so every scaling below rounds.
                bestVersion = -1
                bestVersionId = -1
                inExecution = False
                noNextGen = False
                modelWeight = 1000
                inProgress = False
                isTooOutdated = False

                ' Model types with SHQ stage 0 skip the scan, and the eligibility check below also
                ' excludes them, so they are never weighted.
                If modelShqStage > 0 Then
                    bestReinforces = -1
                    failedVersionId = -1
                    failedRound = 0
                    ' The scan finds the highest version this regime has for the type, which is
                    ' the best version. It also finds the latest failure marker, a column 11 value
                    ' from 1000 to 9999 that a failed air design stores as 1000 plus the round.
                    For m = 0 To data.StringListObj(slotRegimeModels).Length
                        counter2 = Val(data.StringListObj(slotRegimeModels).Data(m, 2)) 'regime
                        If counter2 = RegimeId Then
                            counter = Val(data.StringListObj(slotRegimeModels).Data(m, 1))
                            If counter = modelTypeId Then
                                id = Val(data.StringListObj(slotRegimeModels).Data(m, 0))
                                completeVar = Val(data.StringListObj(slotRegimeModels).Data(m, 4))
                                reinforces = Val(data.StringListObj(slotRegimeModels).Data(m, 5))
                                If completeVar > bestVersion Then
                                    bestVersion = completeVar
                                    bestVersionId = id
                                    bestReinforces = reinforces
                                End If
                                subCounter = Val(data.StringListObj(slotRegimeModels).Data(m, 11))
                                If subCounter >= 1000 And subCounter <= 9999 Then
                                    If subCounter > failedRound Then
                                        failedRound = subCounter
                                        failedVersionId = id
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ptsOnHand = Val(data.StringListObj(slotRegimeModels).GetData(0, bestVersionId, 7))
                    id1 = Val(data.StringListObj(slotRegimeModels).GetData(0, bestVersionId, 8))
                    If ptsOnHand > 0 And ptsOnHand < id1 Then
                        ptsOnHand = ptsOnHand
                    End If

                    ' Example: a failure stored as 1060 means round 60, which falls in the band
                    ' below 75 and gets a delay of 66. The type is skipped until round 126.
                    ' Failures from round 125 on wait 1000 rounds.
                    If failedRound >= 1000 And failedRound <= 9999 Then
                        failedRound -= 1000
                        retryDelay = 50

                        If failedRound < 25 Then
                            retryDelay = 30
                        ElseIf failedRound < 75 Then
                            retryDelay = 66
                        ElseIf failedRound < 125 Then
                            retryDelay = 200
                        Else
                            retryDelay = 1000
                        End If
                        If data.Round < failedRound + retryDelay Then
                            isTooOutdated = True
                        End If
                    End If

                    ' The best version's state is classified. If it needs points, it is in
                    ' progress when points on hand are below the points needed. If it is finished
                    ' with no reinforces, there is no next generation. If no version exists, the
                    ' logic below decides whether a first one may start.
                    If bestVersionId > -1 And id1 >= 1 Then
                        ptsOnHand = Val(data.StringListObj(slotRegimeModels).GetData(0, bestVersionId, 7))
                        id1 = Val(data.StringListObj(slotRegimeModels).GetData(0, bestVersionId, 8))
                        If ptsOnHand >= id1 Then
                            inProgress = False
                        Else
                            inProgress = True
                        End If
                    ElseIf bestVersionId > -1 And bestReinforces < 1 Then
                        noNextGen = True
                    ElseIf bestVersionId < 0 Then
                        ' With no version yet, the logic in column 6 must pass for inExecution. An
                        ' empty logic string passes, because tmp starts at 1.
                        tmp = 1
                        modelLogic = data.StringListObj(slotModelTypes).Data(n, 6)
                        If modelLogic.Length > 0 Then
                            foundNr = tmpSL.FindNr(modelLogic, -1, -1, -1, -1, -1)
                            If foundNr > -1 Then tmp = tmpSL.Weight(foundNr) Else tmp = DrawMod.TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, modelLogic, 0, Nothing) : tmpSL.Add(modelLogic, tmp, 0, 0, 0, 0, 0, True, False)
                        End If
                        If tmp = 1 Then
                            inExecution = True
                        Else
                            inExecution = False
                        End If
                    End If
                End If

                ' A type is weighted only if its stage is above 0 and no higher than shqBestStage,
                ' it still has a next generation and it is not inside a retry delay. Otherwise it
                ' gets no entry at all.
                If modelShqStage <= shqBestStage And modelShqStage > 0 And Not noNextGen And Not isTooOutdated Then
                    If modelOffensive > 0 Then
                        ' Example: modelOffensive 50 and pathWar_Offensive 100 add CInt(1000 *
                        ' 0.1) + CInt(1000 * 0.9 * 5 * 0.5 * 1.0) = 100 + 2250, giving 3350.
                        modelWeight += CInt(modelWeight * 0.1) + CInt(modelWeight * 0.9 * 5 * (modelOffensive / 100) * (pathWar_Offensive / 100))
                    End If
                    If modelDefensive > 0 Then
                        modelWeight += CInt(modelWeight * 0.1) + CInt(modelWeight * 0.9 * 5 * (modelDefensive / 100) * (pathWar_Defensive / 100))
                    End If
                    ' Blend in which 33 percent is fixed and 66 percent follows the average of the
                    ' two economy paths. With both paths at 50, 3350 becomes 1106 + 1106 = 2212.
                    modelWeight = CInt(modelWeight * 0.33) + CInt(modelWeight * 0.66 * ((pathEco_Soviet + pathEco_American) / 2) / 100)
                    ' With no version and failing logic the weight is 0, and the entry is skipped
                    ' later by the modelWeight > 0 check.
                    If Not inExecution And bestVersionId < 1 Then
                        modelWeight = 0
                    ElseIf inExecution Then
                        'Model Type is ready to move on to a new generation
                        modelWeight *= 4
                        ' A first version is multiplied by 4 and by its stage, and again by 20, 10
                        ' or 4 when the best stage is 3, 2 or 1 stages ahead. It is then doubled.
                        ' Stage 3 with best stage 5 gives x240, and types outside 101 to 129 get
                        ' another x20.
                        modelWeight *= modelShqStage
                        If shqBestStage - modelShqStage >= 3 Then
                            modelWeight *= 20
                        ElseIf shqBestStage - modelShqStage >= 2 Then
                            modelWeight *= 10
                        ElseIf shqBestStage - modelShqStage >= 1 Then
                            modelWeight *= 4
                        End If
                        modelWeight *= 2
                        If Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                            modelWeight *= 20
                        End If
                    ElseIf inProgress Then
                        ' A project already under way is multiplied by 20 and by its stage, and by
                        ' a further 20 outside 101 to 129. This keeps started projects strongly
                        ' preferred over new ones.
                        modelWeight *= 20
                        modelWeight *= modelShqStage
                        If Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                            modelWeight *= 20
                        End If
                    ElseIf bestVersionId > 0 Then
                        ' Aging of a finished version. Column 5 of the best version gives the SF
                        ' type id, and column 10 gives the round it started. If the SF type is not
                        ' found, the weight stays unaged.
                        sfTypeIdNr = Val(data.StringListObj(slotRegimeModels).GetData(0, bestVersionId, 5))
                        startRound = Val(data.StringListObj(slotRegimeModels).GetData(0, bestVersionId, 10))
                        sfTypeNr = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(sfTypeIdNr)
                        If sfTypeNr > -1 Then
                            baseWeight = modelWeight

                            ' tmp and tmp2 are the best version's history values 7 and 8, and tmp3
                            ' is its version. Each version after the first raises tmp2 by 10, and
                            ' the top of the scale tmp4 rises by 10 per version.
                            tmp = Val(data.StringListObj(slotModelHistory).GetData2(0, bestVersionId, 1, 7, 2))
                            tmp2 = Val(data.StringListObj(slotModelHistory).GetData2(0, bestVersionId, 1, 8, 2))
                            tmp3 = Val(data.StringListObj(slotRegimeModels).GetData(0, bestVersionId, 4))

                            If tmp3 > 1 Then
                                tmp2 += 10 * (tmp3 - 1)
                            End If

                            tmp4 = 120 + tmp3 * 10
                            If tmp3 > 2 Then
                                tmp3 = tmp3
                            End If

                            ' tmp5 is how far tmp sits between tmp2 and tmp4, as a percentage.
                            ' Version 2 with tmp 100 and tmp2 60 gives tmp2 = 70 and tmp4 = 140,
                            ' so tmp5 = 100 - CInt(4000 / 70) = 100 - 57 = 43.
                            tmp5 = 100 - CInt(100 * (tmp4 - tmp) / (tmp4 - tmp2))
                            tmp6 = data.Round - startRound
                            tmp7 = 10
                            If sfTypeNr > -1 Then
                                ' tmp7 is the version's importance: the larger of its combat
                                ' rating share and its unit group's share, in percent.
                                tmp7 = Math.Max(unitCombatRatingsSL.FindWeight(bestVersionId, -1, -1, -1, -1, -1), relevantTfsSL.FindWeight(data.SFTypeObj(sfTypeNr).UnitGroup, -1, -1, -1, -1, -1))
                            End If

                            ' Only versions with no recorded start round have their age stretched,
                            ' by up to x4.5 for an importance of 66 or more. This lets old
                            ' unrecorded versions age at a speed that matches their importance.
                            If tmp7 >= 66 Then
                                If startRound < 1 Then tmp6 = tmp6 * 4.5
                            ElseIf tmp7 >= 50 Then
                                If startRound < 1 Then tmp6 = tmp6 * 3.5
                            ElseIf tmp7 >= 33 Then
                                If startRound < 1 Then tmp6 = tmp6 * 2.5
                            ElseIf tmp7 >= 22 Then
                                If startRound < 1 Then tmp6 *= 2
                            ElseIf tmp7 >= 14 Then
                                If startRound < 1 Then tmp6 = tmp6 * 1.5
                            ElseIf tmp7 >= 11 Then
                                If startRound < 1 Then tmp6 = tmp6 * 1.25
                            End If

                            ' Importance is floored at 10. Unit groups 3, 4, 8 and 9 are raised to
                            ' at least 15 and then multiplied by 1.25, so 10 becomes 15 and then
                            ' 18.75, which rounds to 19.
                            If tmp7 < 10 Then
                                tmp7 = 10
                                If unitCombatRatingsSL.FindWeight(bestVersionId, -1, -1, -1, -1, -1) < 1 Then
                                End If
                            End If

                            If data.SFTypeObj(sfTypeNr).UnitGroup = 3 Then
                                tmp7 = Math.Max(15, tmp7)
                                tmp7 *= 1.25
                            End If
                            If data.SFTypeObj(sfTypeNr).UnitGroup = 4 Then
                                tmp7 = Math.Max(15, tmp7)
                                tmp7 *= 1.25
                            End If
                            If data.SFTypeObj(sfTypeNr).UnitGroup = 8 Then
                                tmp7 = Math.Max(15, tmp7)
                                tmp7 *= 1.25
                            End If
                            If data.SFTypeObj(sfTypeNr).UnitGroup = 9 Then
                                tmp7 = Math.Max(15, tmp7)
                                tmp7 *= 1.25
                            End If

                            'is an air model
                            If sfTypeNr > -1 Then
                                ' With an aircraft share above 9, an air version's importance is
                                ' multiplied by 1 + max(1, pct/15). A share of 12 doubles it and a
                                ' share of 30 triples it.
                                If data.SFTypeObj(sfTypeNr).Theater = 2 Then
                                    If data.Turn = 4 Then
                                        tmp = tmp
                                    End If
                                    If Air_Aircraft_AsPercentage_Of_Land > 9 Then
                                        tmp7 += CSng(tmp7 * Math.Max(1, (Air_Aircraft_AsPercentage_Of_Land / 15)))
                                    End If
                                End If
                            End If

                            ' Later versions count as less important. Version 3 keeps 0.7 and
                            ' version 8 keeps 0.25. From version 9 the later factors stack, so
                            ' version 14 keeps about 0.2 * 0.66 * 0.45, roughly 6 percent. Version
                            ' 20 or more drops to 0.
                            If tmp3 = 2 Then
                                tmp7 *= 0.8
                            End If
                            If tmp3 = 3 Then
                                tmp7 *= 0.7
                            End If
                            If tmp3 = 4 Then
                                tmp7 *= 0.6
                            End If
                            If tmp3 = 5 Then
                                tmp7 *= 0.5
                            End If
                            If tmp3 = 6 Then
                                tmp7 *= 0.4
                            End If
                            If tmp3 = 7 Then
                                tmp7 *= 0.33
                            End If
                            If tmp3 = 8 Then
                                tmp7 *= 0.25
                            End If
                            If tmp3 >= 9 Then
                                tmp7 *= 0.2
                            End If
                            If tmp3 >= 12 Then
                                tmp7 *= 0.66
                            End If
                            If tmp3 >= 14 Then
                                tmp7 *= 0.45
                            End If
                            If tmp3 >= 18 Then
                                tmp7 *= 0.25
                            End If
                            If tmp3 >= 20 Then
                                tmp7 = 0
                            End If

                            ' The importance band sets the bonus for versions fielded a long time,
                            ' which only types outside 101 to 129 receive, and a multiplier on
                            ' age. For example, importance 40 at age 45 gives x8, x4 and x3 = x96,
                            ' and age becomes 270.
                            If tmp7 > 33 Then
                                'this version gets at least 6 years in the apex before being replaced
                                If tmp6 > 20 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 8
                                End If
                                If tmp6 > 30 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 4
                                End If
                                If tmp6 > 40 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 3
                                End If
                                If tmp6 > 50 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 2
                                End If

                                tmp6 *= 6
                            ElseIf tmp7 > 25 Then
                                'this version gets at least 5 years in the apex before being replaced
                                If tmp6 > 25 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 6
                                End If
                                If tmp6 > 35 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 3
                                End If
                                If tmp6 > 45 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 2
                                End If

                                tmp6 *= 5
                            ElseIf tmp7 > 17 Then
                                'this version gets at least 4 years in the apex
                                If tmp6 > 30 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 4
                                End If
                                If tmp6 > 45 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 2
                                End If

                                tmp6 *= 4
                            ElseIf tmp7 >= 10 Then
                                If tmp6 > 40 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 3
                                End If

                                tmp6 *= 3
                            ElseIf tmp7 > 5 Then
                                If tmp6 > 60 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 2
                                End If

                                tmp6 *= 2
                            ElseIf tmp7 > 2 Then
                                If tmp6 > 120 And Not (modelTypeId >= 101 And modelTypeId <= 129) Then
                                    modelWeight *= 2
                                End If
                                tmp6 = tmp6
                            Else
                                tmp6 = 0
                            End If

                            ' tmp5 is raised to at least 66 percent of the scaled age, capped by
                            ' the scaled age and capped at 100. With tmp5 43 and age 270, it
                            ' becomes 178, then stays 178, then is capped to 100. With age 30, the
                            ' result is min(43, 30) = 30.
                            If tmp5 < CInt(tmp6 * 0.66) Then tmp5 = CInt(tmp6 * 0.66)
                            tmp5 = Math.Min(tmp5, tmp6)
                            If tmp5 > 100 Then tmp5 = 100
                            ' The divisors stack, because every threshold the value passes
                            ' applies. At 50, the divisors 3.5, 2.5, 2 and 1.5 take 3350 to 957,
                            ' 383, 192 and 128, and x50/100 gives 64. At 100, the x2 and /1.5 give
                            ' a net x1.33.
                            If tmp5 >= 100 Then
                                modelWeight *= 2
                            End If
                            If tmp5 <= 20 Then
                                modelWeight /= 18
                            End If
                            If tmp5 <= 40 Then modelWeight /= 6
                            If tmp5 <= 60 Then modelWeight /= 3.5
                            If tmp5 <= 80 Then modelWeight /= 2.5
                            If tmp5 <= 90 Then
                                modelWeight /= 2
                            End If

                            If tmp5 <= 100 Then modelWeight /= 1.5

                            If tmp5 > 20 And modelWeight > 0 Then
                                tmp5 = tmp5
                            End If

                            modelWeight = modelWeight * tmp5 / 100

                            If modelTypeId = 1 Or modelTypeId = 32 Then
                                modelTypeId = modelTypeId
                            End If

                            tmp6 = data.Round - startRound
                            tmp3 = Val(data.StringListObj(slotRegimeModels).GetData(0, bestVersionId, 4))

                            ' Each version must be fielded a minimum time before a successor can
                            ' be weighted at all. Version 1 needs 10 rounds, version 2 needs 15
                            ' and version 3 needs 20. Up to version 5 needs 25, up to 7 needs 30,
                            ' up to 9 needs 40, and beyond that 50.
                            If tmp3 <= 1 Then
                                If tmp6 < 10 Then modelWeight = 0
                            ElseIf tmp3 <= 2 Then
                                If tmp6 < 15 Then modelWeight = 0
                            ElseIf tmp3 <= 3 Then
                                If tmp6 < 20 Then modelWeight = 0
                            ElseIf tmp3 <= 5 Then
                                If tmp6 < 25 Then modelWeight = 0
                            ElseIf tmp3 <= 7 Then
                                If tmp6 < 30 Then modelWeight = 0
                            ElseIf tmp3 <= 9 Then
                                If tmp6 < 40 Then modelWeight = 0
                            Else
                                If tmp6 < 50 Then modelWeight = 0
                            End If

                            modelKind = Val(data.StringListObj(slotModelTypes).Data(n, 5))
                            modelCategory = Val(data.StringListObj(slotModelTypes).Data(n, 4))
                            upgradeAvailable = False

                            ' upgradeAvailable is set from pairs of a history value of the best
                            ' version and a tech of this regime at 100 or more. It is checked only
                            ' for early versions (up to 5, 4, 3 or 4 by kind and category). A
                            ' history value below 24 sets it with no tech needed.
                            If modelKind = 2 And tmp3 <= 5 Then
                                tech303 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 303, 1, RegimeId, 2)))
                                tech308 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 308, 1, RegimeId, 2)))
                                tech59 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 59, 1, RegimeId, 2)))
                                armorHistory = CInt(Val(Me.ai.game.Data.StringListObj(slotModelHistory).GetData2(0, bestVersionId, 1, 42, 2)))
                                If armorHistory < 24 Then upgradeAvailable = True
                                If armorHistory = 24 And tech303 >= 100 Then upgradeAvailable = True
                                If armorHistory = 25 And tech308 >= 100 Then upgradeAvailable = True
                                If armorHistory = 26 And tech59 >= 100 Then upgradeAvailable = True
                            End If

                            ' Category 1 versions up to 4 check weapon history 41 against techs 9
                            ' and 43. Category 4 versions up to 3 check the same history value
                            ' against tech 307.
                            If modelCategory = 1 And tmp3 <= 4 Then
                                tech9 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 9, 1, RegimeId, 2)))
                                tech43 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 43, 1, RegimeId, 2)))
                                weaponHistory = CInt(Val(Me.ai.game.Data.StringListObj(slotModelHistory).GetData2(0, bestVersionId, 1, 41, 2)))
                                If weaponHistory = 11 And tech9 >= 100 Then upgradeAvailable = True
                                If weaponHistory = 12 And tech43 >= 100 Then upgradeAvailable = True
                            End If

                            If modelCategory = 4 And tmp3 <= 3 Then
                                'laser upgrade
                                tech307 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 307, 1, RegimeId, 2)))
                                laserHistory = CInt(Val(Me.ai.game.Data.StringListObj(slotModelHistory).GetData2(0, bestVersionId, 1, 41, 2)))
                                If laserHistory = 41 And tech307 >= 100 Then upgradeAvailable = True
                            End If

                            ' For kind 20 up to version 4, comm history 200 to 207 with tech 310
                            ' owned enables an upgrade. Model types 31 to 36 also upgrade when
                            ' history 98 is below 1 and tech 306 is owned.
                            If modelKind = 20 And tmp3 <= 4 Then '20=comms
                                comm_Lvl = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 306, 1, RegimeId, 2)))
                                comm_ProtonGunned = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 310, 1, RegimeId, 2)))
                                commHistory = CInt(Val(Me.ai.game.Data.StringListObj(slotModelHistory).GetData2(0, bestVersionId, 1, 42, 2)))
                                commHistory98 = CInt(Val(Me.ai.game.Data.StringListObj(slotModelHistory).GetData2(0, bestVersionId, 1, 98, 2)))

                                If commHistory >= 200 And commHistory <= 207 And comm_ProtonGunned >= 100 Then upgradeAvailable = True
                                modelTypeCheck = CInt(Val(data.StringListObj(slotModelTypes).Data(n, 0)))
                                If modelTypeCheck >= 31 And modelTypeCheck <= 36 Then
                                    If commHistory98 < 1 And comm_Lvl >= 100 Then upgradeAvailable = True
                                    If commHistory98 > 0 Then
                                        tmp = tmp
                                    End If
                                End If
                            End If

                            ' An available upgrade blends in baseWeight, the weight before aging,
                            ' scaled by the combat rating share. For example, a share of 10 with
                            ' weight 64 and base 1000 gives (64 * 90 + 1000 * 1250 * 10) / 100 =
                            ' 125058, which overrides the aging penalty.
                            If upgradeAvailable = True Then
                                If CInt(Val(data.StringListObj(slotModelTypes).Data(n, 0))) = 1 Then
                                    tmp = tmp
                                End If
                                'weight reflects combat rank of the model type
                                rankWeight = unitCombatRatingsSL.FindWeight(bestVersionId, -1, -1, -1, -1, -1)

                                If rankWeight <= 0 Then
                                    modelWeight = modelWeight
                                ElseIf rankWeight <= 2 Then
                                    modelWeight = ((modelWeight * (100 - rankWeight)) + (baseWeight * 250 * rankWeight)) / 100
                                ElseIf rankWeight <= 4 Then
                                    modelWeight = ((modelWeight * (100 - rankWeight)) + (baseWeight * 600 * rankWeight)) / 100
                                ElseIf rankWeight <= 8 Then
                                    modelWeight = ((modelWeight * (100 - rankWeight)) + (baseWeight * 1000 * rankWeight)) / 100
                                ElseIf rankWeight <= 16 Then
                                    modelWeight = ((modelWeight * (100 - rankWeight)) + (baseWeight * 1250 * rankWeight)) / 100
                                ElseIf rankWeight <= 32 Then
                                    modelWeight = ((modelWeight * (100 - rankWeight)) + (baseWeight * 2500 * rankWeight)) / 100
                                ElseIf rankWeight <= 48 Then
                                    modelWeight = ((modelWeight * (100 - rankWeight)) + (baseWeight * 3750 * rankWeight)) / 100
                                Else
                                    modelWeight = ((modelWeight * (100 - rankWeight)) + (baseWeight * 5000 * rankWeight)) / 100
                                End If
                            End If
                        End If

                        ' Air rules apply only while air is enabled and the type still has weight.
                        ' Types 107 and 108 are dropped and 106 is divided by 3.
                        If Me.ai.game.EventRelatedObj.Helper_AirEnabled() And modelWeight > 0 Then
                            If modelTypeId = 107 Or modelTypeId = 108 Then
                                modelWeight = 0
                            End If
                            If modelTypeId = 106 Then
                                modelWeight /= 3
                            End If
                            If modelTypeId >= 101 And modelTypeId <= 129 Then
                                If data.Turn = 3 And (modelTypeId = 102 Or modelTypeId = 103) Then
                                    tmp = tmp
                                End If

                                ' Each air range needs its own tech owned, at 100 or more: 350 for
                                ' 101 to 109, 355 for 111 to 119 and 359 for 121 to 129. Without
                                ' it the type gets weight 0.
                                tmp5 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 350, 1, RegimeId, 2)))
                                tmp6 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 355, 1, RegimeId, 2)))
                                tmp7 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 359, 1, RegimeId, 2)))

                                If modelTypeId >= 101 And modelTypeId <= 109 And tmp5 < 100 Then modelWeight = 0
                                If modelTypeId >= 111 And modelTypeId <= 119 And tmp6 < 100 Then modelWeight = 0
                                If modelTypeId >= 121 And modelTypeId <= 129 And tmp7 < 100 Then modelWeight = 0

                                ' A first air version is divided by 8. With an aircraft share
                                ' above 4 it is instead set to the largest weight in the list so
                                ' far, scaled by up to 1.25 * 1.35 * 1.35. A share of 10 gives x1
                                ' and a share of 20 gives about x2.28. A share of 4 or less gives
                                ' 0.
                                If bestVersionId < 1 And Not inProgress Then
                                    modelWeight /= 8
                                    If Air_Aircraft_AsPercentage_Of_Land > 4 Then
                                        If weightedModelTypesSL.Counter > -1 Then
                                            maxWeight = 0
                                            For subLoop = 0 To weightedModelTypesSL.Counter
                                                If weightedModelTypesSL.Weight(subLoop) > maxWeight Then maxWeight = weightedModelTypesSL.Weight(subLoop)
                                            Next
                                            modelWeight = maxWeight
                                            modelWeight = modelWeight * Math.Min(1.25, (Air_Aircraft_AsPercentage_Of_Land / 10))
                                            modelWeight = modelWeight * Math.Min(1.35F, (Air_Aircraft_AsPercentage_Of_Land / 10))
                                            modelWeight = modelWeight * Math.Min(1.35F, (Air_Aircraft_AsPercentage_Of_Land / 10))
                                        Else
                                            modelWeight *= CInt(Math.Min(3, (Air_Aircraft_AsPercentage_Of_Land / 10)))
                                        End If
                                    Else
                                        modelWeight = 0
                                    End If
                                End If
                            End If

                            ' Any type from 101 to 129 is dropped when Air_Yes is False, whatever
                            ' its earlier weight.
                            If modelTypeId >= 101 And modelTypeId <= 129 Then
                                If Not Air_Yes Then modelWeight = 0
                            End If
                            ' GetData2 reads column 5 of this regime's row for model types 103 and
                            ' 104. If both are below 1, types 111 and 121 are divided by 10.
                            If modelTypeId = 111 Or modelTypeId = 121 Then
                                tmp5 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeModels).GetData2(1, 103, 2, RegimeId, 5)))
                                tmp6 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeModels).GetData2(1, 104, 2, RegimeId, 5)))
                                If tmp5 < 1 And tmp6 < 1 Then
                                    'not in progress
                                    modelWeight /= 10
                                End If
                            End If

                            ' The 111 to 119 range is divided by 10 once this regime has a
                            ' positive column 5 value for type 121 or 122.
                            If modelTypeId >= 111 And modelTypeId <= 119 Then
                                tmp5 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeModels).GetData2(1, 121, 2, RegimeId, 5)))
                                tmp6 = CInt(Val(Me.ai.game.Data.StringListObj(slotRegimeModels).GetData2(1, 122, 2, RegimeId, 5)))
                                If tmp5 > 0 Or tmp6 > 0 Then
                                    modelWeight /= 10
                                End If
                            End If

                            ' Types 111 to 129 are dropped when Air_Economical_ThopterBased is
                            ' below 50.
                            If Air_Economical_ThopterBased < 50 And modelTypeId >= 111 And modelTypeId <= 129 Then
                                modelWeight = 0
                            End If
                        End If
                    End If

                    If modelTypeId = 1 Or modelTypeId = 32 Then
                        modelTypeId = modelTypeId
                    End If

                    ' The final weight is divided by 5. When type 102 or 103 is added, an existing
                    ' model type entry for 101 is removed first, so 101 does not compete with its
                    ' successors.
                    If modelWeight > 0 Then
                        modelWeight /= 5
                        Me.ai.AddLog("MODELTYPE " & data.StringListObj(slotModelTypes).GetData(0, modelTypeId, 1) & "' (id " & modelTypeId.ToString & "), bestVersion=" & bestVersion.ToString & ", in Progress=" & inProgress.ToString & " gets weight: " & modelWeight.ToString)
                        If Me.ai.game.EventRelatedObj.Helper_AirEnabled() Then
                            If modelTypeId = 102 And weightedModelTypesSL.FindNr(101, 2, -1, -1, -1, -1) > -1 Then weightedModelTypesSL.RemoveNr(weightedModelTypesSL.FindNr(101, 2, -1, -1, -1, -1))
                            If modelTypeId = 103 And weightedModelTypesSL.FindNr(101, 2, -1, -1, -1, -1) > -1 Then weightedModelTypesSL.RemoveNr(weightedModelTypesSL.FindNr(101, 2, -1, -1, -1, -1))
                        End If
                        ' Data1 = 2 marks the entry as a model type for the draw.
                        weightedModelTypesSL.Add(modelTypeId, modelWeight, 2, 0, 0, 0, 0, False, False)
                    End If
                End If
            Next

            'correct ratio between land models and air models
            If Me.ai.game.EventRelatedObj.Helper_AirEnabled() Then
                tmp = 0
                tmp2 = 0

                For n = 0 To weightedModelTypesSL.Counter
                    If weightedModelTypesSL.Data1(n) = 2 And weightedModelTypesSL.Weight(n) > 0 Then
                        If weightedModelTypesSL.Id(n) >= 100 And weightedModelTypesSL.Id(n) <= 129 Then
                            tmp += weightedModelTypesSL.Weight(n)
                        Else
                            tmp2 += weightedModelTypesSL.Weight(n)
                        End If
                    End If
                Next
                airWeight = 1
                If tmp > 0 And tmp2 > 0 Then
                    If Not Air_Yes Then
                        tmp3 = (tmp2 + tmp) * Math.Max(2, 0 + Air_Aircraft_AsPercentage_Of_Land) / 100
                    Else
                        tmp3 = (tmp2 + tmp) * Math.Max(10, 10 + Air_Aircraft_AsPercentage_Of_Land) / 100
                    End If

                    If tmp > tmp3 Then
                        airWeight = tmp3 / tmp
                    End If
                End If
                If airWeight < 1 Then
                    For n = 0 To weightedModelTypesSL.Counter
                        If weightedModelTypesSL.Data1(n) = 2 And weightedModelTypesSL.Weight(n) > 0 Then
                            If weightedModelTypesSL.Id(n) >= 100 And weightedModelTypesSL.Id(n) <= 129 Then
                                weightedModelTypesSL.Weight(n) = weightedModelTypesSL.Weight(n) * airWeight
                            End If
                        End If
                    Next
                End If
            End If

            'normalize model type weights against the tech weights
            weightAfterModels = weightedModelTypesSL.totalWeight() + 10
            If weightBeforeModels < 1 Then weightBeforeModels = 1
            tmp = weightAfterModels - weightBeforeModels
            ' modelNeedRatio is the model types' added weight over the tech total. Dividing 0.35
            ' by it makes the model types sum to about 35 percent of the tech total. For example,
            ' techs at 10010 and models adding 30000 give a ratio of about 3.0 and a multiplier of
            ' about 0.117. The multiplier is clamped to between 0.02 and 20, and each weight stays
            ' at least 1.
            modelNeedRatio = tmp / weightBeforeModels
            If modelNeedRatio > 0 Then
                modelWeightMod = 0.35 / modelNeedRatio
                If modelWeightMod > 20 Then modelWeightMod = 20
                If modelWeightMod < 0.02 Then modelWeightMod = 0.02
                Me.ai.AddLog("MODEL TYPE Weight MOD = " & modelWeightMod.ToString)
                For n = 0 To weightedModelTypesSL.Counter
                    If weightedModelTypesSL.Data1(n) = 2 And weightedModelTypesSL.Weight(n) > 0 Then
                        weightedModelTypesSL.Weight(n) = Math.Max(1, CInt(weightedModelTypesSL.Weight(n) * modelWeightMod))
                    End If
                Next
            End If

            ' averageWeight is taken after normalization. It is blended into each OOB candidate
            ' below, which pulls extreme OOB weights toward the typical candidate.
            averageWeight = weightedModelTypesSL.totalWeight() / Math.Max(1, weightedModelTypesSL.Counter + 1)
            weightBeforeOobs = weightedModelTypesSL.totalWeight() + 10

            'OOB candidates
            tmp_sharedSorting = choicesSL.Clone()

            ' OOB candidates are scored only when the reinforcement choice list is not empty.
            ' Otherwise the pass offers techs and model types only.
            If tmp_sharedSorting.Counter > -1 Then
                ' The table is indexed by TOE type id, with the model type ids from TOE columns 7,
                ' 9, 11, 13, 15 and 17. This requires TOE ids below 6000.
                ReDim oobModelTypeGenerics(5999, 20)
                For m = 0 To data.StringListObj(slotToeTypes).Length
                    tmp = Val(data.StringListObj(slotToeTypes).Data(m, 0))
                    For genCol = 7 To 17 Step 2
                        modelTypeId = Val(data.StringListObj(slotToeTypes).Data(m, genCol))
                        oobModelTypeGenerics(tmp, genCol) = modelTypeId
                    Next
                Next

                ownedCount = 0

                ' The cloned choices are passed through Helper_PercentifySL. Their weights feed
                ' the unification, military and expansion scores below.
                tmp_sharedSorting = Helper_PercentifySL(tmp_sharedSorting)

                tmp_oobGenericList = New SimpleList
                tmp_oobGenericList_works = New SimpleList

                ' Every finished model project of this regime contributes the reinforcement
                ' library id of its model type, from column 9 through ReinfLibId. These ids are
                ' used to find the OOBs that could use what the regime has built.
                For m = 0 To data.StringListObj(slotRegimeModels).Length
                    counter2 = Val(data.StringListObj(slotRegimeModels).Data(m, 2))
                    If counter2 = RegimeId Then
                        counter = Val(data.StringListObj(slotRegimeModels).Data(m, 1))
                        ptsOnHand = Val(data.StringListObj(slotRegimeModels).Data(m, 7))
                        id1 = Val(data.StringListObj(slotRegimeModels).Data(m, 8))
                        If ptsOnHand >= id1 Then
                            reinfId = Val(data.StringListObj(slotModelTypes).GetData(0, counter, 9))
                            reinfId = data.ReinfLibId(reinfId).id
                            If reinfId > -1 Then
                                tmp_oobGenericList.Add(reinfId, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next

                'compare new OOB candidates
                For m = 0 To data.StringListObj(slotOobTypes).Length
                    ' Only generic OOB types are candidates: column 4 below 1 and column 3, the
                    ' generic id, equal to the type's own id. A generic already completed, with
                    ' regime column 4 at 1 or more, only raises ownedCount.
                    id = Val(data.StringListObj(slotOobTypes).Data(m, 0))
                    genericId = Val(data.StringListObj(slotOobTypes).Data(m, 3))
                    completeVar = Val(data.StringListObj(slotOobTypes).Data(m, 4))
                    If id < 100 Then
                        id = id
                    End If
                    If completeVar < 1 And genericId = id Then
                        score = Val(data.StringListObj(slotRegimeOobs).GetData2(0, id, 1, RegimeId, 4))
                        If score < 1 Then
                            researchDone = Val(data.StringListObj(slotRegimeOobs).GetData2(0, id, 1, RegimeId, 5))
                            researchNeeded = Val(data.StringListObj(slotRegimeOobs).GetData2(0, id, 1, RegimeId, 6))
                            ' Research already under way starts at 400 and doubles past 30, 60 and
                            ' 80 percent, so 70 of 100 done gives 1600. Such entries get Data5 =
                            ' 1, which gives them a x20 bonus later. Generics not yet started get
                            ' a flat 30.
                            If researchDone < researchNeeded And researchDone > 0 Then
                                tmp = 400
                                If researchDone > researchNeeded * 0.3 Then tmp *= 2
                                If researchDone > researchNeeded * 0.6 Then tmp *= 2
                                If researchDone > researchNeeded * 0.8 Then tmp *= 2
                                tmp_oobGenericList_works.Add(id, tmp, 0, 0, 0, 0, 1, True, False)
                            Else
                                tmp_oobGenericList_works.Add(id, 30, 0, 0, 0, 0, 0, True, False)
                            End If
                        Else
                            'generic is already owned
                            ownedCount += 1
                        End If
                    End If
                Next

                ' For each id from the finished projects, the generic OOBs whose TOE slots include
                ' it are listed, with the number of distinct model types each uses. The first
                ' entry after SortHighSpeed, which orders by that number, gains 200 and the Data5
                ' flag if this regime has not completed it.
                For n = 0 To tmp_oobGenericList.Counter
                    tmp_oobSubSL = New SimpleList
                    exitCritCore = False
                    For m = 0 To data.StringListObj(slotOobTypes).Length
                        id = Val(data.StringListObj(slotOobTypes).Data(m, 0))
                        genericId = Val(data.StringListObj(slotOobTypes).Data(m, 3))
                        completeVar = Val(data.StringListObj(slotOobTypes).Data(m, 4))
                        If completeVar < 1 And genericId = id Then
                            tmp_SLsub = New SimpleList
                            For colNr = 12 To 21
                                counter = Val(data.StringListObj(slotOobTypes).Data(m, colNr))
                                If counter > 0 Then
                                    For p = 7 To 17 Step 2
                                        modelTypeId = oobModelTypeGenerics(counter, p)
                                        If modelTypeId > 0 Then
                                            tmp_SLsub.AddWeight(modelTypeId, 1, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                    Next
                                End If
                            Next

                            If tmp_SLsub.FindNr(tmp_oobGenericList.Id(n), -1, -1, -1, -1, -1) > -1 Then
                                tmp_oobSubSL.Add(id, tmp_SLsub.Counter, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    If tmp_oobSubSL.Counter > -1 Then
                        tmp_oobSubSL.SortHighSpeed()
                        simplestOob = tmp_oobSubSL.Id(0)
                        completeVar = Val(data.StringListObj(slotRegimeOobs).GetData2(0, simplestOob, 1, RegimeId, 4))
                        If completeVar < 1 Then 'not built yet? then add weight
                            tmp_oobGenericList_works.AddWeight(simplestOob, 200, 0, 0, 0, 0, 1, True, False, False)
                            Me.ai.AddLog("Doesn't have simpelest OOB#" & simplestOob.ToString & " yet.")
                        End If
                    End If
                Next

                ' Candidates whose logic in column 5 fails are removed. The loop runs backwards so
                ' that RemoveNr does not skip entries.
                For n = tmp_oobGenericList_works.Counter To 0 Step -1
                    oobLogic = data.StringListObj(slotOobTypes).GetData(0, tmp_oobGenericList_works.Id(n), 5)
                    tmp = 1

                    If oobLogic.Length > 0 Then
                        foundNr = tmpSL.FindNr(oobLogic, -1, -1, -1, -1, -1)
                        If foundNr > -1 Then tmp = tmpSL.Weight(foundNr) Else tmp = DrawMod.TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, oobLogic, 0, Nothing) : tmpSL.Add(oobLogic, tmp, 0, 0, 0, 0, 0, True, False)
                    End If
                    If tmp_oobGenericList_works.Id(n) = 410 Then
                        n = n
                    End If
                    If tmp < 1 Then
                        tmp_oobGenericList_works.RemoveNr(n)
                    End If
                Next

                'Unification
                unificationScore = tmp_sharedSorting.FindWeight(26, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(37, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(38, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(55, -1, -1, -1, -1, -1)
                'Military domination
                militaryScore = tmp_sharedSorting.FindWeight(29, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(30, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(44, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(46, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(45, -1, -1, -1, -1, -1)
                ' These sums add the percent weights of selected reinforcement choice ids and act
                ' as three strategic leanings.
                militaryScore += tmp_sharedSorting.FindWeight(39, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(48, -1, -1, -1, -1, -1)
                'Expansion
                expansionScore = tmp_sharedSorting.FindWeight(28, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(47, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(49, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(50, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(56, -1, -1, -1, -1, -1) + tmp_sharedSorting.FindWeight(57, -1, -1, -1, -1, -1)
                ' Each score is floored at 1 so the divisions below cannot divide by zero. The
                ' scores are then rescaled to sum to about 100. For example, military 30,
                ' expansion 10 and unification 10 become 60, 20 and 20.
                If unificationScore < 1 Then unificationScore = 1
                If militaryScore < 1 Then militaryScore = 1
                If expansionScore < 1 Then expansionScore = 1
                oobGenericList_overall_AI_Score = 100 / (militaryScore + expansionScore + unificationScore)

                militaryScore *= oobGenericList_overall_AI_Score
                unificationScore *= oobGenericList_overall_AI_Score
                expansionScore *= oobGenericList_overall_AI_Score

                ' Each candidate's TOE slots are expanded into model types and converted to
                ' percentage shares by Helper_PercentifySL_Real. Each model type present then
                ' multiplies oobMod by a factor derived from the war paths and the scores above.
                For m = 0 To tmp_oobGenericList_works.Counter
                    id = tmp_oobGenericList_works.Id(m)
                    tmp_oobSubSL2 = New SimpleList
                    counter2 = Val(data.StringListObj(slotOobTypes).FindRow(0, id))
                    If counter2 > -1 Then
                        For colNr = 12 To 21
                            counter = Val(data.StringListObj(slotOobTypes).Data(counter2, colNr))
                            If counter > 0 Then
                                For p2 = 7 To 17 Step 2
                                    modelTypeId = oobModelTypeGenerics(counter, p2)
                                    If modelTypeId > 0 Then
                                        tmp_oobSubSL2.AddWeight(modelTypeId, 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    tmp_oobSubSL2 = Helper_PercentifySL_Real(tmp_oobSubSL2)
                    oobMod = 1000
                    ' Example: pathWar_Defensive 50 keeps factor26 at 1000. A 40 percent share of
                    ' model type 26 then gives oobMod = 1000 * 1000 * 40 / 100000 = 400, so OOBs
                    ' using it only partly are damped.
                    If tmp_oobSubSL2.FindWeight(26, -1, -1, -1, -1, -1) > 0 Then
                        factor26 = 1000
                        factor26 = factor26 * pathWar_Defensive / 50
                        factor26 = factor26 * pathWar_Defensive / 50
                        oobMod = oobMod * factor26 * tmp_oobSubSL2.FindWeight(26, -1, -1, -1, -1, -1) / 100000
                    End If

                    If tmp_oobSubSL2.FindWeight(37, -1, -1, -1, -1, -1) > 0 Then
                        factor37 = 1000
                        factor37 = factor37 * unificationScore / 40
                        oobMod = oobMod * factor37 * tmp_oobSubSL2.FindWeight(37, -1, -1, -1, -1, -1) / 100000
                    End If

                    If tmp_oobSubSL2.FindWeight(38, -1, -1, -1, -1, -1) > 0 Then
                        factor38 = 1000
                        factor38 = factor38 * militaryScore / 20
                        oobMod = oobMod * factor38 * tmp_oobSubSL2.FindWeight(38, -1, -1, -1, -1, -1) / 100000
                    End If

                    If tmp_oobSubSL2.FindWeight(28, -1, -1, -1, -1, -1) > 0 Then
                        factor28 = 1000
                        factor28 = factor28 * unificationScore / 50
                        oobMod = oobMod * factor28 * tmp_oobSubSL2.FindWeight(28, -1, -1, -1, -1, -1) / 100000
                    End If

                    ' Factor 27 rises with offensive posture and falls with defensive posture and
                    ' with expansion. Factor 34 squares both path ratios, so it reacts more
                    ' strongly to the same settings.
                    If tmp_oobSubSL2.FindWeight(27, -1, -1, -1, -1, -1) > 0 Then
                        factor27 = 1000
                        factor27 = factor27 * Math.Min(2, 10 / expansionScore)
                        factor27 = factor27 * pathWar_Offensive / 50
                        factor27 = factor27 * 30 / pathWar_Defensive
                        oobMod = oobMod * factor27 * tmp_oobSubSL2.FindWeight(27, -1, -1, -1, -1, -1) / 100000
                    End If

                    If tmp_oobSubSL2.FindWeight(34, -1, -1, -1, -1, -1) > 0 Then
                        factor34 = 1000
                        factor34 = factor34 * Math.Min(3, expansionScore / 10)
                        factor34 = factor34 * pathWar_Offensive / 50
                        factor34 = factor34 * pathWar_Offensive / 50
                        factor34 = factor34 * 30 / pathWar_Defensive
                        factor34 = factor34 * 30 / pathWar_Defensive
                        oobMod = oobMod * factor34 * tmp_oobSubSL2.FindWeight(34, -1, -1, -1, -1, -1) / 100000
                    End If

                    If tmp_oobSubSL2.FindWeight(29, -1, -1, -1, -1, -1) > 0 Then
                        factor29 = 1000
                        factor29 = factor29 * pathWar_Offensive / 50
                        factor29 = factor29 * pathWar_Offensive / 50
                        factor29 = factor29 * pathWar_Offensive / 50
                        factor29 = factor29 * pathWar_Offensive / 50
                        factor29 = factor29 * Math.Min(1, 10 / militaryScore)
                        oobMod = oobMod * factor29 * tmp_oobSubSL2.FindWeight(29, -1, -1, -1, -1, -1) / 100000
                    End If

                    If tmp_oobSubSL2.FindWeight(30, -1, -1, -1, -1, -1) > 0 Then
                        factor30 = 1000
                        factor30 = factor30 * Math.Min(2, expansionScore / 10)
                        factor30 = factor30 * Math.Min(1, militaryScore / 20)
                        oobMod = oobMod * factor30 * tmp_oobSubSL2.FindWeight(30, -1, -1, -1, -1, -1) / 100000
                    End If

                    If tmp_oobSubSL2.FindWeight(44, -1, -1, -1, -1, -1) > 0 Then
                        factor44 = 1000
                        factor44 = factor44 * pathWar_Offensive / 50
                        factor44 = factor44 * pathWar_Offensive / 50
                        factor44 = factor44 * pathWar_Offensive / 50
                        factor44 = factor44 * pathWar_Offensive / 50
                        factor44 = factor44 * Math.Min(1, militaryScore / 20)
                        oobMod = oobMod * factor44 * tmp_oobSubSL2.FindWeight(44, -1, -1, -1, -1, -1) / 100000
                    End If

                    If tmp_oobSubSL2.FindWeight(30, -1, -1, -1, -1, -1) > 0 Then
                        factor30b = 1000
                        factor30b = factor30b * Math.Min(2, 10 / expansionScore)
                        factor30b = factor30b * Math.Min(1, 40 / militaryScore)
                        factor30b = factor30b * pathWar_Defensive / 50
                        oobMod = oobMod * factor30b * tmp_oobSubSL2.FindWeight(30, -1, -1, -1, -1, -1) / 100000
                    End If

                    ' The candidate's weight is rescaled by oobMod per 1000. A weight of 1600 with
                    ' oobMod 400 becomes 640.
                    If tmp_oobGenericList_works.Weight(m) > 0 Then
                        tmp_oobGenericList_works.Weight(m) = tmp_oobGenericList_works.Weight(m) * oobMod / 1000
                    End If
                Next

                tmp = 0
                tmp2 = 0
                For n = 0 To tmp_oobGenericList_works.Counter
                    If tmp_oobGenericList_works.Weight(n) > tmp Then tmp = tmp_oobGenericList_works.Weight(n)
                Next
                ' Candidates are dropped once ownedCount exceeds a cap that grows with SHQ stage
                ' and round. For stage 4 at round 90, the cap is 2 + 4 = 6, then + CInt(30/8) = 4
                ' gives 10, then + CInt(60/10) = 6 gives 16, so owning 17 generics blocks new
                ' ones.
                For n = 0 To tmp_oobGenericList_works.Counter
                    oobName = data.StringListObj(slotOobTypes).GetData(0, tmp_oobGenericList_works.Id(n), 1)

                    If tmp_oobGenericList_works.Weight(n) > 0 And tmp_oobGenericList_works.Data1(n) < 1 Then
                        tmp = tmp_oobGenericList_works.Weight(n)
                        tmp2 = 2
                        If shqBestStage = 2 Then
                            tmp2 += 1
                        End If
                        If shqBestStage = 3 Then
                            tmp2 += 2
                        End If
                        If shqBestStage = 4 Then
                            tmp2 += 4
                        End If
                        If shqBestStage = 5 Then
                            tmp2 += 1
                        End If
                        If shqBestStage >= 6 Then
                            tmp2 += 1
                        End If
                        tmp3 = data.Round
                        tmp2 += CInt(Math.Min(30, tmp3) / 8)

                        tmp3 -= 30
                        If tmp3 > 0 Then
                            tmp2 += CInt(Math.Min(100, tmp3) / 10)
                        End If
                        tmp3 -= 100
                        If tmp3 > 0 Then
                            tmp2 += CInt(tmp3 / 15)
                        End If

                        If ownedCount > tmp2 Then
                            tmp = 0
                        End If

                        If tmp > 0 Then
                            Me.ai.AddLog("OOB Candidate = OOB#" & tmp_oobGenericList_works.Id(n).ToString & ": " & oobName & " gets weight=" & tmp.ToString & ".")
                            ' The logged weight is blended two parts to one with averageWeight.
                            ' The entry is added with Data1 = 3 and carries the Data5 research
                            ' flag.
                            tmp = (tmp + tmp + averageWeight) / 3
                            weightedModelTypesSL.Add(tmp_oobGenericList_works.Id(n), tmp, 3, 0, 0, 0, tmp_oobGenericList_works.Data5(n), False, False)
                        End If
                    End If
                Next
            End If

            'normalize OOB type weights
            weightAfterOobs = weightedModelTypesSL.totalWeight() + 10
            ' OOB types are normalized like the model types, but to about 10 percent of the
            ' pre-OOB total, with the same 0.02 to 20 clamp and a floor of 1.
            tmp = weightAfterOobs - weightBeforeOobs
            If weightBeforeOobs < 1 Then weightBeforeOobs = 1
            oobNeedRatio = tmp / weightBeforeOobs
            ' Seeding from GameID, Turn and Round makes the double pool the same on every pass of
            ' a call. It happens in about 16 out of 100 calls.
            poolRandom = New System.Random(DrawMod.TGame.Data.GameID + DrawMod.TGame.Data.Turn * 1012 + DrawMod.TGame.Data.Round * 44)
            doublePool = False
            If poolRandom.Next(0, 100) < 16 Then
                doublePool = True
            End If
            If oobNeedRatio > 0 Then
                oobWeightMod = 0.1 / oobNeedRatio
                If oobWeightMod > 20 Then oobWeightMod = 20
                If oobWeightMod < 0.02 Then oobWeightMod = 0.02
                Me.ai.AddLog("OOB TYPE Weight MOD = " & oobWeightMod.ToString)
                For n = 0 To weightedModelTypesSL.Counter
                    If weightedModelTypesSL.Data1(n) = 3 And weightedModelTypesSL.Weight(n) > 0 Then
                        weightedModelTypesSL.Weight(n) = Math.Max(1, CInt(weightedModelTypesSL.Weight(n) * oobWeightMod))
                        ' Research already under way gets x20 and its flag is cleared. Otherwise,
                        ' when the double pool is on, each OOB gets x10. This favors finishing
                        ' projects over starting new ones.
                        If weightedModelTypesSL.Data5(n) = 1 Then
                            weightedModelTypesSL.Data5(n) = 0
                            weightedModelTypesSL.Weight(n) = weightedModelTypesSL.Weight(n) * 20
                        ElseIf doublePool Then
                            weightedModelTypesSL.Weight(n) = weightedModelTypesSL.Weight(n) * 10
                        End If
                    End If
                Next
            End If

            ' Purchases continue only if the list still has an entry once zero and negative
            ' weights are removed.
            If weightedModelTypesSL.Counter > -1 Then continuePurchases = True

            weightedModelTypesSL.removeWeight0orLower()

            If weightedModelTypesSL.Counter = -1 Then continuePurchases = False

            If weightedModelTypesSL.Counter > -1 Then
                Me.ai.AddLog("")
                Me.ai.AddLog("PICK RANDOM ITEM based on weight...")
                ' The draw is seeded from round, turn and the remaining points, capped at 1800.
                ' Each pass therefore draws with a new seed as the points fall.
                n = weightedModelTypesSL.GetRandomSlotbasedOnWeightWithSeed(3882 + data.Round * 19 + 123 * data.Turn * Math.Min(1800, totalAiPoints))
                aiTechLogic = ""
                ' Data1 routes the purchase: 1 is a tech, 2 is a model type and 3 is an OOB type.
                ' A failed draw buys nothing but still costs shqCost below.
                If n = -1 Then
                    pickedTechId = 0
                    aiTechLogic = ""
                    pickedModelTypeId = 0
                    oobTypeId = 0
                    choice1 = 0
                    choice2 = 0
                    choice3 = 0
                    choice4 = 0
                    choice5 = 0
                    choice6 = 0
                    choice7 = 0
                ElseIf weightedModelTypesSL.Data1(n) = 1 Then
                    pickedTechId = weightedModelTypesSL.Id(n)
                    aiTechLogic = ""
                    pickedModelTypeId = 0
                    oobTypeId = 0
                    choice1 = 0
                    choice2 = 0
                    choice3 = 0
                    choice4 = 0
                    choice5 = 0
                    choice6 = 0
                    choice7 = 0
                ElseIf weightedModelTypesSL.Data1(n) = 2 Then
                    pickedTechId = 0
                    aiTechLogic = ""
                    pickedModelTypeId = weightedModelTypesSL.Id(n)
                    oobTypeId = 0
                    choice1 = 0
                    choice2 = 0
                    choice3 = 0
                    choice4 = 0
                    choice5 = 0
                    choice6 = 0
                    choice7 = 0
                ElseIf weightedModelTypesSL.Data1(n) = 3 Then
                    pickedTechId = 0
                    aiTechLogic = ""
                    pickedModelTypeId = 0
                    oobTypeId = weightedModelTypesSL.Id(n)
                    choice1 = 0
                    choice2 = 0
                    choice3 = 0
                    choice4 = 0
                    choice5 = 0
                    choice6 = 0
                    choice7 = 0
                Else
                    ' Any other Data1 reads a slotAiTech row, using the entry's id as the row
                    ' index. That row can name a tech, model type and OOB together, with choice
                    ' values and a logic string run on completion.
                    n = weightedModelTypesSL.Id(n)
                    pickedTechId = CInt(Val(data.StringListObj(slotAiTech).Data(n, 1)))
                    pickedModelTypeId = CInt(Val(data.StringListObj(slotAiTech).Data(n, 2)))
                    oobTypeId = CInt(Val(data.StringListObj(slotAiTech).Data(n, 3)))
                    choice1 = CInt(Val(data.StringListObj(slotAiTech).Data(n, 4)))
                    choice2 = CInt(Val(data.StringListObj(slotAiTech).Data(n, 5)))
                    choice3 = CInt(Val(data.StringListObj(slotAiTech).Data(n, 9)))
                    choice4 = 0
                    choice5 = 0
                    choice6 = 0
                    choice7 = 0
                    aiTechLogic = data.StringListObj(slotAiTech).Data(n, 7)
                End If

                ' shqCost is a tenth of the starting balance, at least 10 and at most what
                ' remains. With 250 points, each purchase costs 25, so up to 10 purchases fit.
                ' With 7 left, the last purchase costs 7.
                shqCost = Math.Min(totalAiPoints, Math.Max(10, CInt(startAiPoints / 10)))

                If pickedTechId > 0 Then
                    existingSearchCompletion = CInt(Val(data.StringListObj(slotRegimeTech).GetData2(0, pickedTechId, 1, RegimeId, 2)))
                    tmp = CInt(Val(data.StringListObj(slotTechType).GetData(0, pickedTechId, 6)))
                    counter2 = CInt(Val(data.StringListObj(slotTechType).GetData(0, pickedTechId, 2)))

                    gainedPts = 0
                    ' Kind 1 techs gain progress in proportion to spend. shqCost 25 on cost 500
                    ' gives CInt(100 * 0.05) = 5 points. When that rounds to 0, a random roll may
                    ' still award 1.
                    If counter2 = 1 And tmp > 0 Then
                        gainedPts = CInt(100 * (shqCost / tmp))
                        If gainedPts = 0 And DrawMod.RandyNumber.Next(0, Math.Max(1, CInt(tmp / 100))) < shqCost Then gainedPts = 1
                    Else
                        ' Other kinds take shqCost tries. Each try first needs a 1 from Next(1,
                        ' cost), then two rolls from 0 to 100 above the running completion. At
                        ' completion 50, each passing try gains with a chance of about 0.25, so
                        ' progress slows as completion rises.
                        tmpCompletion = existingSearchCompletion
                        For m = 1 To shqCost
                            If DrawMod.RandyNumber.Next(1, Math.Max(1, tmp)) = 1 Then
                                If DrawMod.RandyNumber.Next(0, 101) > tmpCompletion Then
                                    If DrawMod.RandyNumber.Next(0, 101) > tmpCompletion Then
                                        gainedPts += 1
                                        tmpCompletion += 1
                                    End If
                                End If
                            End If
                        Next
                    End If
                    existingSearchCompletion += gainedPts
                    Me.ai.AddLog("Gained " & gainedPts.ToString & " pts on tech '" & data.StringListObj(slotTechType).GetData(0, pickedTechId, 1) & "' (id " & pickedTechId.ToString & ") , now has: " & existingSearchCompletion.ToString)
                    ' Completion is clamped at 100, which the weighting treats as owned.
                    ' aiTechLogic is only non-empty for slotAiTech picks.
                    If existingSearchCompletion >= 100 Then
                        existingSearchCompletion = 100
                        If aiTechLogic.Length > 0 Then
                            DrawMod.TGame.EventRelatedObj.ExecSetLogic(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, aiTechLogic, 0, "")
                        End If
                        Me.ai.AddLog("Research finished on tech id " & pickedTechId.ToString)
                    End If
                    data.StringListObj(slotRegimeTech).SetData2(0, pickedTechId, 1, RegimeId, 2, existingSearchCompletion, True)
                End If

                If pickedModelTypeId > 0 Then
                    ' An "AI notes" column is added to narrow model tables. The project code below
                    ' reads and writes column 11 as the cutting marker and the failure round.
                    If data.StringListObj(slotRegimeModels).Width <= 10 Then
                        data.StringListObj(slotRegimeModels).AddCol(data.StringListObj(slotRegimeModels).Width, "AI notes")
                    End If

                    cheapVersion = 0
                    cheapId = 0
                    firstCount = 0
                    projectId = 0
                    cheapFirstId = -1
                    cuttingVersion = 0
                    cuttingId = 0
                    cuttingFirstId = -1

                    ' One scan finds the highest cutting version (column 11 above 0), the highest
                    ' cheap version and the version 1 row of each line. It also finds an
                    ' unfinished project of the picked type, keeping the last one it meets.
                    For n = 0 To data.StringListObj(slotRegimeModels).Length
                        id = Val(data.StringListObj(slotRegimeModels).Data(n, 0))
                        counter = Val(data.StringListObj(slotRegimeModels).Data(n, 1))
                        counter2 = Val(data.StringListObj(slotRegimeModels).Data(n, 2))
                        completeVar = Val(data.StringListObj(slotRegimeModels).Data(n, 4))
                        wp1 = Val(data.StringListObj(slotRegimeModels).Data(n, 6))
                        ptsOnHand = Val(data.StringListObj(slotRegimeModels).Data(n, 7))
                        id1 = Val(data.StringListObj(slotRegimeModels).Data(n, 8))
                        subCounter = Val(data.StringListObj(slotRegimeModels).Data(n, 11))

                        If counter2 = RegimeId Then
                            If completeVar = 1 And counter = pickedModelTypeId Then
                                firstCount += 1
                            End If
                            If subCounter > 0 Then
                                'cutting edge project
                                If completeVar > cuttingVersion And counter = pickedModelTypeId Then
                                    If completeVar = 1 Then cuttingFirstId = id
                                    cuttingVersion = completeVar
                                    cuttingId = id
                                End If
                                If ptsOnHand < id1 And counter = pickedModelTypeId Then
                                    projectId = id
                                End If
                            Else
                                'cheap project
                                If completeVar > cheapVersion And counter = pickedModelTypeId Then
                                    If completeVar = 1 Then cheapFirstId = id
                                    cheapVersion = completeVar
                                    cheapId = id
                                End If
                                If ptsOnHand < id1 And counter = pickedModelTypeId Then
                                    projectId = id
                                End If
                            End If
                        End If
                    Next

                    newId = -1
                    ' With no unfinished project, a new row gets the highest id plus 1 and the
                    ' cost from Helper_GetModelCost as points needed. It starts with 0 points on
                    ' hand.
                    If projectId < 1 Then
                        'create a new project
                        newId = data.StringListObj(slotRegimeModels).GetHighestValue(0, False)
                        If newId < 0 Then newId = 0

                        modelCost = DrawMod.TGame.EventRelatedObj.Helper_GetModelCost(pickedModelTypeId, cheapVersion > 0, cheapId, DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).id)
                        newId += 1
                        newVersion = 1

                        If pickedModelTypeId >= 101 And pickedModelTypeId <= 129 Then
                            tmp = tmp
                        End If

                        ' When the cheap line has the higher version, the new row continues the
                        ' cutting line: version cuttingVersion + 1, linked to cuttingFirstId, with
                        ' column 11 set to "1". Otherwise it continues the cheap line with column
                        ' 11 set to "0".
                        If cheapVersion > cuttingVersion Then
                            If cuttingVersion > 0 Then newVersion = cuttingVersion + 1
                            data.StringListObj(slotRegimeModels).AddRowWithData(newId.ToString, pickedModelTypeId.ToString, RegimeId.ToString, "", (cuttingVersion + 1).ToString, 0.ToString, cuttingFirstId.ToString, 0.ToString, modelCost.ToString, "0", "0", "1", "", "", "", "", "", "", "", "", "")
                            Me.ai.AddLog("Added a new CHEAP model project of modelType id " & pickedModelTypeId.ToString)
                        Else
                            If cheapVersion > 0 Then newVersion = cheapVersion + 1
                            data.StringListObj(slotRegimeModels).AddRowWithData(newId.ToString, pickedModelTypeId.ToString, RegimeId.ToString, "", (cheapVersion + 1).ToString, 0.ToString, cheapFirstId.ToString, 0.ToString, modelCost.ToString, "0", "0", "0", "", "", "", "", "", "", "", "", "")
                            Me.ai.AddLog("Added a new CUTTING-EDGE model project of modelType id " & pickedModelTypeId.ToString)
                        End If
                        projectId = newId
                    End If

                    If projectId > 0 Then
                        completeVar = CInt(Val(data.StringListObj(slotRegimeModels).GetData(0, projectId, 4)))
                        wp1 = CInt(Val(data.StringListObj(slotRegimeModels).GetData(0, projectId, 6)))
                        ptsOnHand = CInt(Val(data.StringListObj(slotRegimeModels).GetData(0, projectId, 7)))
                        id1 = CInt(Val(data.StringListObj(slotRegimeModels).GetData(0, projectId, 8)))
                        subCounter = CInt(Val(data.StringListObj(slotRegimeModels).GetData(0, projectId, 11)))

                        ' A model project receives twice shqCost, capped at points needed. For
                        ' example, needed 300, on hand 260 and cost 25 give 310, capped to 300,
                        ' which completes it.
                        ptsOnHand += (shqCost * 2)
                        If ptsOnHand >= id1 Then ptsOnHand = id1

                        If ptsOnHand <= 0 Then
                            ptsOnHand = ptsOnHand
                        End If
                        Me.ai.AddLog("Added pts to new model project of modelType id " & pickedModelTypeId.ToString & ".. now " & ptsOnHand.ToString & " of " & id1.ToString & ".")
                        data.StringListObj(slotRegimeModels).SetData(0, projectId, 7, ptsOnHand, False)

                        If pickedModelTypeId = 101 Then
                            tmp = tmp
                        End If

                        ' On completion, a non-zero column 11 selects the cutting choices.
                        ' previousVersion is the column 6 link, set only for versions after the
                        ' first.
                        If ptsOnHand >= id1 And id1 > -1 Then
                            cutting = False
                            If subCounter > 0 Then
                                cutting = True
                            End If

                            choice1 = 0
                            choice2 = 0
                            choice3 = 0
                            choice4 = 0
                            choice5 = 0
                            choice6 = 0
                            choice7 = 0
                            previousVersion = -1
                            If completeVar > 1 Then
                                If wp1 > 0 Then
                                    previousVersion = wp1
                                End If
                            End If
                            If pickedModelTypeId >= 101 And pickedModelTypeId <= 129 Then
                                choicesModelSL = ModelsChoicesForAI_Air(pickedModelTypeId, aiEconomic, cutting, shqBestStage, completeVar = 1, previousVersion)
                            Else
                                choicesModelSL = ModelsChoicesForAI(pickedModelTypeId, aiEconomic, cutting, shqBestStage)
                            End If
                            ' Choice ids 1 to 7 from the choice list fill choice1 to choice7. Ids
                            ' not present leave their choice at 0.
                            For n = 0 To choicesModelSL.Counter
                                If choicesModelSL.Id(n) = 1 Then
                                    choice1 = choicesModelSL.Weight(n)
                                End If
                                If choicesModelSL.Id(n) = 2 Then
                                    choice2 = choicesModelSL.Weight(n)
                                End If
                                If choicesModelSL.Id(n) = 3 Then
                                    choice3 = choicesModelSL.Weight(n)
                                End If
                                If choicesModelSL.Id(n) = 4 Then
                                    choice4 = choicesModelSL.Weight(n)
                                End If
                                If choicesModelSL.Id(n) = 5 Then
                                    choice5 = choicesModelSL.Weight(n)
                                End If
                                If choicesModelSL.Id(n) = 6 Then
                                    choice6 = choicesModelSL.Weight(n)
                                End If
                                If choicesModelSL.Id(n) = 7 Then
                                    choice7 = choicesModelSL.Weight(n)
                                End If
                            Next
                            If pickedModelTypeId = 1 Then
                                tmp = tmp
                            End If

                            If pickedModelTypeId >= 101 And pickedModelTypeId <= 129 Then
                                'air SF only
                                unitGenericSL_works = Me.ai.game.EventRelatedObj.Helper_GetViableNewAirModel(pickedModelTypeId, RegimeId, choice1, choice2, choice3, choice4, choice5, choice6, choice7, 16, True, True)
                                ' Air designs are tried with the value 16 first, then 12, then 8,
                                ' until the first weight is 1 or more.
                                If unitGenericSL_works.Weight(0) < 1 Then unitGenericSL_works = Me.ai.game.EventRelatedObj.Helper_GetViableNewAirModel(pickedModelTypeId, RegimeId, choice1, choice2, choice3, choice4, choice5, choice6, choice7, 12, True, True)
                                If unitGenericSL_works.Weight(0) < 1 Then unitGenericSL_works = Me.ai.game.EventRelatedObj.Helper_GetViableNewAirModel(pickedModelTypeId, RegimeId, choice1, choice2, choice3, choice4, choice5, choice6, choice7, 8, True, True)

                                ' A failed air design refunds the project's points needed and
                                ' stores 1000 plus the round in column 11. The retry delay above
                                ' reads this, and the cleanup keeps the row because of it.
                                If unitGenericSL_works.Weight(0) < 1 Then
                                    tmp = tmp
                                    totalAiPoints += id1
                                    data.StringListObj(slotRegimeModels).SetData(0, projectId, 11, 1000 + data.Round, False)
                                    Me.ai.AddLog("Failed air modelType id " & pickedModelTypeId.ToString)
                                Else
                                    choice1 = unitGenericSL_works.Weight(0)
                                    choice2 = unitGenericSL_works.Weight(1)
                                    choice3 = unitGenericSL_works.Weight(2)
                                    choice4 = unitGenericSL_works.Weight(3)
                                    choice5 = unitGenericSL_works.Weight(4)
                                    choice6 = unitGenericSL_works.Weight(5)
                                    choice7 = unitGenericSL_works.Weight(6)
                                    DrawMod.TGame.EventRelatedObj.Helper_NewModel(projectId, choice1, choice2, choice3, RegimeId, choice4, choice5, choice6, choice7, False, False, -1, 0)
                                    ' A new model can change the outcome of logic strings, so the
                                    ' cache is replaced and later passes re-evaluate them.
                                    tmpSL = New SimpleStringList
                                End If
                            Else
                                DrawMod.TGame.EventRelatedObj.Helper_NewModel(projectId, choice1, choice2, choice3, RegimeId, 0, 0, 0, 0, False, False, -1, 0)
                                tmpSL = New SimpleStringList
                            End If

                            ' For slotAiTech picks, the linked logic runs once the model project
                            ' completes, whether the design was air or not, and even if the air
                            ' design failed.
                            If aiTechLogic.Length > 0 Then
                                DrawMod.TGame.EventRelatedObj.ExecSetLogic(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, aiTechLogic, 0, "")
                            End If
                            Me.ai.AddLog("Finished modelType id " & pickedModelTypeId.ToString)
                        End If
                    End If
                End If

                If oobTypeId > 0 Then
                    ' An existing row of this regime with column 2 at 1 and column 4 below 1 is
                    ' research already under way. The first match is continued.
                    oobRow = -1
                    For n = 0 To data.StringListObj(slotRegimeOobs).Length
                        id = Val(data.StringListObj(slotRegimeOobs).Data(n, 0))
                        counter = Val(data.StringListObj(slotRegimeOobs).Data(n, 1))
                        If id = oobTypeId And counter = RegimeId Then
                            counter2 = Val(data.StringListObj(slotRegimeOobs).Data(n, 2))
                            completeVar = Val(data.StringListObj(slotRegimeOobs).Data(n, 4)) 'completed
                            If counter2 = 1 And completeVar < 1 Then
                                oobRow = n
                                Exit For
                            End If
                        End If
                    Next
                    ' New research cost is the column 11 cost times sqrt(owned / 10), floored at
                    ' 1. Owning 35 gives CInt(3.5) = 4, which doubles the cost. Owning fewer than
                    ' 15 leaves it unchanged.
                    If oobRow = -1 Then
                        oobCost = Val(data.StringListObj(slotOobTypes).GetData(0, oobTypeId, 11))
                        oobsOwned = data.StringListObj(slotRegimeOobs).GetData2Count(1, RegimeId, 4, 1)
                        oobsOwned = CInt(oobsOwned / 10)
                        If oobsOwned < 1 Then oobsOwned = 1
                        oobCost = CInt(oobCost * Math.Sqrt(oobsOwned))
                        data.StringListObj(slotRegimeOobs).SetData2(0, oobTypeId, 1, RegimeId, 5, 0, True)
                        data.StringListObj(slotRegimeOobs).SetData2(0, oobTypeId, 1, RegimeId, 2, 1, True)
                        data.StringListObj(slotRegimeOobs).SetData2(0, oobTypeId, 1, RegimeId, 6, oobCost, True)
                        oobRow = data.StringListObj(slotRegimeOobs).FindRow2(0, oobTypeId, 1, RegimeId)

                        Me.ai.AddLog("Started research on OobType id " & oobTypeId.ToString)
                    End If

                    'ok, now do the research
                    If oobRow > -1 Then
                        ' The linked logic runs on every OOB research purchase, not only on
                        ' completion.
                        If aiTechLogic.Length > 0 Then
                            DrawMod.TGame.EventRelatedObj.ExecSetLogic(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, aiTechLogic, 0, "")
                        End If
                        existingSearchCompletion = CInt(Val(data.StringListObj(slotRegimeOobs).GetData2(0, oobTypeId, 1, RegimeId, 5)))
                        tmp = CInt(Val(data.StringListObj(slotRegimeOobs).GetData2(0, oobTypeId, 1, RegimeId, 6)))
                        ' OOB research gains four times shqCost, capped at the cost. The cost of
                        ' 200 at shqCost 25 takes two purchases.
                        existingSearchCompletion += shqCost * 4
                        If existingSearchCompletion > tmp Then existingSearchCompletion = tmp

                        Me.ai.AddLog("oobType id " & oobTypeId.ToString & " research now at " & existingSearchCompletion.ToString & " of " & tmp.ToString)

                        data.StringListObj(slotRegimeOobs).SetData2(0, oobTypeId, 1, RegimeId, 5, existingSearchCompletion, False)

                        ' Completion sets column 4 to 1. Every other OOB type with the same
                        ' generic id in column 3 that the regime has no row for is added as owned
                        ' for free.
                        If existingSearchCompletion >= tmp Then
                            Me.ai.AddLog("Finished OobType research for id " & oobTypeId.ToString)
                            data.StringListObj(slotRegimeOobs).SetData2(0, oobTypeId, 1, RegimeId, 4, 1, False)

                            genericId = CInt(Val(data.StringListObj(slotOobTypes).GetData(0, oobTypeId, 3))) 'generic's ID
                            tmpStr = ""

                            For n = 0 To data.StringListObj(slotOobTypes).Length
                                modelTypeId = CInt(Val(data.StringListObj(slotOobTypes).Data(n, 0)))
                                oobName = data.StringListObj(slotOobTypes).Data(n, 1)
                                tmpGeneric = CInt(Val(data.StringListObj(slotOobTypes).Data(n, 3)))
                                If tmpGeneric = genericId And Not (modelTypeId = oobTypeId) Then
                                    'same oob generic
                                    If Not data.StringListObj(slotRegimeOobs).FindValue2(0, modelTypeId.ToString, 1, RegimeId.ToString) Then
                                        'dont already have it
                                        Me.ai.AddLog("Gives free oobType id " & modelTypeId.ToString)
                                        data.StringListObj(slotRegimeOobs).AddRowWithData(modelTypeId.ToString, RegimeId.ToString, 1.ToString, 0.ToString, 0.ToString, 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        If tmpStr.Length > 0 Then tmpStr &= ", "
                                        tmpStr &= oobName
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                ' Every draw costs shqCost, even when it bought nothing.
                totalAiPoints -= shqCost
            End If

            If totalAiPoints < 0 Then totalAiPoints = 0

            Me.ai.AddLog("Ai Points left = " & totalAiPoints.ToString)
            ' The balance is saved after every pass, so the stored value matches whatever has been
            ' spent if a later pass stops the loop.
            data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "aiPoints", 2, totalAiPoints, True)
        End While

        ' The log is written once when the loop ends. Off turns write it early, before returning.
        Me.ai.WriteLog(zzName)
    End Sub

End Class
