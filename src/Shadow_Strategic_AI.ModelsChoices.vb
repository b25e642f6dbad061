' Picks, for one model type, which unit type (sfTypeId) the AI should build in each of up to three
' choice groups. It scores candidate rows from data string lists against enemy strength, resource
' balance, temperature, fast mode and budget stage. The group choice types come from the
' model-types list, and three passes run over the groups: pass 0 and pass 2 handle groups of
' choice type 24, and pass 1 handles the others. This lets type-24 groups be judged against the
' capacity recorded in pass 0 and the sizes picked in pass 1. Candidate stats come from logic
' strings evaluated by CheckLogicStringStart against the flags list and the flag-instructions
' list, where MODELTYPE, MODELTYPEID and SIZE are written first. The five slot fields index
' data.StringListObj and are read on every call.
Partial Public Class Shadow_Strategic_AI

    ''' <summary>
    ''' Index of the model-types list; rows are looked up by model type id, and columns 2, 4, 5 and
    ''' 15 give the base unit type id and the choice type of groups 1 to 3.
    ''' </summary>
    Public slotModelTypes As Integer
    ''' <summary>
    ''' Index of the choice list; each row is one candidate. It holds its choice type in column 0,
    ''' result ids in columns 1 and 2, a log description in 3, an optional logic condition in 4, a
    ''' transport slot in 9, a strength bonus in 10 and a minimum tech stage in 12.
    ''' </summary>
    Public slotModelTypeChoices As Integer
    ''' <summary>
    ''' Index of the stats list. A row applies when its column 0 contains "[modelTypeId]" or the
    ''' theater tag; column 1 names a modelstats slot, column 2 holds the logic string giving its
    ''' value, and columns 7 and 8 can bind the row to one candidate.
    ''' </summary>
    Public slotModelTypeStats As Integer
    ''' <summary>
    ''' Index of the flags list whose ID is passed to every CheckLogicStringStart call made here.
    ''' </summary>
    Public slotFlags As Integer
    ''' <summary>
    ''' Index of the flag-instructions list; MODELTYPE, MODELTYPEID and SIZE are written into it so
    ''' that logic strings evaluated afterwards can read them.
    ''' </summary>
    Public slotFlagInstructions As Integer


    ''' <summary>
    ''' Returns a SimpleList of (group number 1 to 3, chosen sfTypeId) pairs, at most one per group,
    ''' and only for groups where some candidate ends with a positive weight, so the list can be
    ''' empty. ecoAi supplies itemProduction and itemNeed for the resource multipliers, and
    ''' lowBudgetVersion with tStage switches off whole design categories.
    ''' </summary>
    Public Function ModelsChoicesForAI(modelTypeId As Integer, ByRef ecoAi As Shadow_Economic_AI, lowBudgetVersion As Boolean, tStage As Integer) As SimpleList
        Dim modelTypeIdChoice As Integer
        Dim regime As Integer
        Dim sfTypeId As Integer
        Dim sfType As Integer
        Dim strengthListNr As Integer
        Dim ownStrength As Integer
        Dim choiceMinStage As Integer
        Dim modMaxStrength As Integer
        Dim modChoiceMinStrength As Integer
        Dim modChoiceChoiceSlot As Integer
        Dim modChoiceChoiceSlotReplace As Integer
        Dim modChoiceChoiceToSlot As Integer


        Dim employedTransport As Integer
        Dim newLogic As String


        Dim max_modela As Integer
        Dim modelstatID As Integer
        Dim count As Integer
        Dim logic As Integer
        Dim newModelInstructions As String

        Dim theater As String


        Dim modelChoices As New SimpleList
        Dim allowMain As Boolean = True
        Dim allowAux As Boolean = True
        Dim allowRail As Boolean = True
        Dim allowPMBomber As Boolean = True
        Dim allowTruckArti As Boolean = True
        ' Under the low-budget version the stage unlocks categories step by step. At stage 4 or
        ' below none of main, aux, rail, PM bomber or truck artillery is allowed. Stage 5 adds aux
        ' and PM bomber, stage 6 adds rail and truck artillery, and from stage 7 all are allowed.
        ' Designs whose stats mark them as a disallowed category end with weight 0.
        If lowBudgetVersion = True Then
            If tStage <= 4 Then
                allowMain = False
                allowAux = False
                allowRail = False
                allowPMBomber = False
                allowTruckArti = False
            ElseIf tStage <= 5 Then
                allowMain = False
                allowRail = False
                allowTruckArti = False
            ElseIf tStage <= 6 Then
                allowMain = False
            ElseIf tStage <= 7 Then

            End If

        End If


        ai.AddLog("")
        ai.AddLog("------------------CHOICE DETERMINATION ---------------------------------------")
        ai.AddLog("")

        ' Fast-mode settings of the AI and the player come from the game-keys list; values above 5
        ' are treated as 0.
        Dim aiFastMode As Integer = Val(data.StringListObj(slotGameKeys).GetData(0, 2, 2))
        Dim PlayerFastMode As Integer = Val(data.StringListObj(slotGameKeys).GetData(0, 1, 2))
        If aiFastMode > 5 Then aiFastMode = 0
        If PlayerFastMode > 5 Then PlayerFastMode = 0

        ' The lowest temperature reported by the event helper; together with the fast modes it
        ' sets the winter threshold below.
        Dim minimumTemperature As Integer = TGame.EventRelatedObj.Helper_GetMinimumTemperature()

        ' requireWinterTech is a lower bound on candidate sfTypeId for choice type 2. A fast mode
        ' of 2 or a minimum below -55 gives 24. Fast mode 1 gives 23 below -35 and 21 otherwise.
        ' With no fast mode, a minimum below -20 gives 22, and otherwise it stays 0. Example: no
        ' fast mode at -30 gives 22.
        Dim requireWinterTech As Integer = 0
        'winter requirement lag
        If PlayerFastMode >= 2 Or aiFastMode >= 2 Or minimumTemperature < -55 Then
            requireWinterTech = 24

        ElseIf PlayerFastMode >= 1 Or aiFastMode >= 1 Then

            If minimumTemperature < -35 Then
                requireWinterTech = 23
            Else
                requireWinterTech = 21
            End If
        ElseIf minimumTemperature < -20 Then

            requireWinterTech = 22
        End If


        ' Base unit type of this model type. Its UnitGroup decides which enemy units count in the
        ' strength scan, and whether the transport and strength steps apply (groups 1, 3 and 4).
        modelTypeIdChoice = Val(data.StringListObj(slotModelTypes).GetData(0, modelTypeId, 2))
        sfTypeId = TGame.HandyFunctionsObj.GetSFTypeByID(modelTypeIdChoice)

        Dim unitGroup As Integer

        unitGroup = data.SFTypeObj(sfTypeId).UnitGroup
        Dim maxAT As Integer

        Dim maxCombatantStrength As Integer

        ' Strength list found through CheckStringlistID; its column 1, keyed by a strength key or
        ' an sfTypeId, gives a strength value used both for the enemy scan and for ownStrength
        ' below.
        strengthListNr = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 446, 0, 0))


        ' Both maxima start at 0 and only grow during the scan, then get raised to round-based
        ' floors.
        maxCombatantStrength = 0
        maxAT = 0

        'Determine max strength of available units
        For count = 0 To data.StringListObj(slotRegimeModels).Length
            modelTypeIdChoice = Val(data.StringListObj(slotRegimeModels).Data(count, 1))
            ' In each regime-models row column 2 holds a regime id and column 5 a stat id; rows of
            ' this regime (RegimeId) and ids that do not resolve to an index are skipped.
            sfTypeId = Val(data.StringListObj(slotRegimeModels).Data(count, 2))
            If sfTypeId <> RegimeId Then
                modelstatID = Val(data.StringListObj(slotRegimeModels).Data(count, 5))
                sfType = TGame.HandyFunctionsObj.GetSFTypeByID(modelstatID)
                regime = TGame.HandyFunctionsObj.GetRegimeByID(sfTypeId)

                If regime > -1 Then
                    If sfType > -1 Then
                        ' With And binding tighter than Or, a unit counts if its regime is not
                        ' AI-run and shares this unit group, or, when this unit group is 1, if its
                        ' unit group is 0 whatever its regime.
                        If data.RegimeObj(regime).AI = False And data.SFTypeObj(sfType).UnitGroup = unitGroup Or unitGroup = 1 And data.SFTypeObj(sfType).UnitGroup = 0 Then
                            ' SFTypeVar(41) keys the combatant strength and SFTypeVar(42) the
                            ' anti-tank value in the strengthListNr list. Values of 0 or below, or 999
                            ' and up, are ignored.
                            max_modela = data.SFTypeObj(sfType).SFTypeVar(41)
                            modMaxStrength = Val(data.StringListObj(strengthListNr).GetData(0, max_modela, 1))
                            If modMaxStrength > 0 And modMaxStrength < 999 Then


                                If modMaxStrength > maxCombatantStrength Then
                                    maxCombatantStrength = modMaxStrength

                                End If
                            End If

                            max_modela = data.SFTypeObj(sfType).SFTypeVar(42)
                            modMaxStrength = Val(data.StringListObj(strengthListNr).GetData(0, max_modela, 1))
                            If modMaxStrength > 0 And modMaxStrength < 999 Then


                                If modMaxStrength > maxAT Then
                                    maxAT = modMaxStrength

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' The scanned maxima are raised to round-based floors and never lowered. Up to round 20
        ' both are at least 50; to round 40 the floors are 70 combatant and 100 anti-tank; to 90
        ' they are 110 and 150; to 150 they are 140 and 200; later 180 and 200. Example: round 60
        ' with a scanned combatant maximum of 80 gives 110.
        If data.Round <= 20 Then
            If maxCombatantStrength < 50 Then
                maxCombatantStrength = 50

            End If

            If maxAT < 50 Then
                maxAT = 50

            End If
        ElseIf data.Round <= 40 Then
            If maxCombatantStrength < 70 Then
                maxCombatantStrength = 70

            End If

            If maxAT < 100 Then
                maxAT = 100

            End If
        ElseIf data.Round <= 90 Then
            If maxCombatantStrength < 110 Then
                maxCombatantStrength = 110

            End If

            If maxAT < 150 Then
                maxAT = 150

            End If
        ElseIf data.Round <= 150 Then
            If maxCombatantStrength < 140 Then
                maxCombatantStrength = 140

            End If

            If maxAT < 200 Then
                maxAT = 200

            End If
        Else
            If maxCombatantStrength < 180 Then
                maxCombatantStrength = 180

            End If

            If maxAT < 200 Then
                maxAT = 200

            End If
        End If

        ' Index 0 is unused; entries 1 to 3 hold each group's choice type, and 0 means the group
        ' has none.
        Dim groupChoiceTypes(3) As Integer


        groupChoiceTypes(1) = Val(data.StringListObj(slotModelTypes).GetData(0, modelTypeId, 4))
        groupChoiceTypes(2) = Val(data.StringListObj(slotModelTypes).GetData(0, modelTypeId, 5))
        groupChoiceTypes(3) = Val(data.StringListObj(slotModelTypes).GetData(0, modelTypeId, 15))

        ' Only choice rows whose minimum stage (column 12) is at most the highest Data1 value in
        ' ShqList take part.
        Dim max_techknow As Integer = 0
        'Determine highest techknow
        For count = 0 To ShqList.Counter
            If ShqList.Data1(count) > max_techknow Then max_techknow = ShqList.Data1(count)
        Next

        'set the proper instructions
        data.StringListObj(slotFlagInstructions).SetData(0, "MODELTYPE", 1, modelTypeId, True)
        data.StringListObj(slotFlagInstructions).SetData(0, "MODELTYPEID", 1, modelTypeId, True)


        'get theater for choosing the proper modelstats
        Dim model_theater_naval As Boolean = False
        Dim model_theater_air As Boolean = False
        theater = "[all]"
        Dim modelBaseChoicesSFTypeId As Integer
        Dim modelBaseChoicesSFType As Integer
        ' The base unit type's Theater picks the stats tag: 1 gives "[navy]", 2 gives "[air]", and
        ' anything else keeps "[all]". Stats rows match either this tag or the model type's own
        ' "[id]" tag.
        modelBaseChoicesSFTypeId = Val(ai.game.Data.StringListObj(slotModelTypes).GetData(0, modelTypeId, 2))
        If modelBaseChoicesSFTypeId > 0 Then
            modelBaseChoicesSFType = ai.game.HandyFunctionsObj.GetSFTypeByID(modelBaseChoicesSFTypeId)
            If modelBaseChoicesSFType > 0 Then
                If ai.game.Data.SFTypeObj(modelBaseChoicesSFType).Theater = 1 Then
                    model_theater_naval = True
                End If
                If ai.game.Data.SFTypeObj(modelBaseChoicesSFType).Theater = 2 Then
                    model_theater_air = True
                End If
            End If
        End If
        If model_theater_air = True Then
            theater = "[air]"
        End If
        If model_theater_naval = True Then
            theater = "[navy]"
        End If

        ' State shared across passes: groupsWithChoices counts groups with a choice type,
        ' bestAdjWeightTotal holds the top capacity (modelstats(3)) found in pass 0, and
        ' maxSizeOfUnit sums the size (modelstats(5)) of each pick made in pass 1.
        Dim resultAdjRoundMulti As Single
        Dim choicegroupcount As Integer = 0
        Dim bestAdjWeightTotal As Integer = 0
        Dim groupsWithChoices As Integer = 0
        Dim maxSizeOfUnit As Integer = 0
        Dim weightBeforeStrength As Integer
        Dim bestAdjWeight As Integer
        Dim averageSize As Integer
        Dim transportNeed As Integer

        ' SIZE is reset once here, not per candidate, so its value carries from one candidate to
        ' the next until a general slot 5 or 6 row rewrites it.
        data.StringListObj(slotFlagInstructions).SetData(0, "SIZE", 1, 0, True)

        ' Three passes over the three groups; the condition below decides which groups each pass
        ' handles.
        For choicegroupcount = 0 To 2
            For challengergroup As Integer = 1 To 3
                ' Counted in pass 0 only, over all groups whatever their choice type.
                If groupChoiceTypes(challengergroup) > 0 And choicegroupcount = 0 Then
                    groupsWithChoices += 1
                End If

                ' With And before Or, this reads as (positive type, pass 1, type not 24) or (pass
                ' 0 or 2, type 24). Type-24 groups are thus scored twice: first to record their
                ' capacity, then, after pass 1 has summed the other picks' sizes, to be chosen.
                If groupChoiceTypes(challengergroup) > 0 And choicegroupcount = 1 And groupChoiceTypes(challengergroup) <> 24 Or (choicegroupcount = 2 Or choicegroupcount = 0) And groupChoiceTypes(challengergroup) = 24 Then

                    ai.AddLog("***** ChoiceType: " + groupChoiceTypes(challengergroup).ToString)


                    ' Candidates for this group in this pass, stored as (sfTypeId, weight, size).
                    Dim iteration1List As New SimpleList
                    For n As Integer = 0 To data.StringListObj(slotModelTypeChoices).Length
                        modelTypeIdChoice = Val(data.StringListObj(slotModelTypeChoices).Data(n, 0))
                        choiceMinStage = Val(data.StringListObj(slotModelTypeChoices).Data(n, 12))

                        'sort out the modelChoiceType

                        If modelTypeIdChoice = groupChoiceTypes(challengergroup) And choiceMinStage <= max_techknow Then


                            newLogic = data.StringListObj(slotModelTypeChoices).Data(n, 4)

                            logic = 1

                            ' An empty condition means the row always applies; otherwise the logic
                            ' string must evaluate above 0 or the row is skipped.
                            If newLogic.Length > 0 Then
                                logic = TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, newLogic, 0, Nothing)
                            End If


                            If logic > 0 Then
                                ' From here modelTypeIdChoice and sfTypeId hold the candidate's
                                ' own ids, which bound stats rows are matched against.
                                modelTypeIdChoice = Val(data.StringListObj(slotModelTypeChoices).Data(n, 1))
                                sfTypeId = Val(data.StringListObj(slotModelTypeChoices).Data(n, 2))

                                employedTransport = Val(data.StringListObj(slotModelTypeChoices).Data(n, 9))


                                modChoiceMinStrength = Val(data.StringListObj(slotModelTypeChoices).Data(n, 10))
                                newModelInstructions = data.StringListObj(slotModelTypeChoices).Data(n, 3)

                                ' Every candidate starts at weight 1000 before the multipliers
                                ' below.
                                max_modela = 1000
                                ' For model type 12 this is "[12]"; the brackets keep "[1]" from
                                ' matching inside "[12]".
                                Dim searchstring As String = "[" + modelTypeId.ToString + "]"

                                ' A fresh zeroed stats array for each candidate, indexed by slot
                                ' numbers from the stats list.
                                Dim modelstats(999) As Integer



                                ' First stats pass collects general rows, those with columns 7 and
                                ' 8 both 0. Rows bound to this candidate are skipped here and
                                ' handled in the second pass.
                                For n2 As Integer = 0 To data.StringListObj.Item(slotModelTypeStats).Length
                                    If InStr(data.StringListObj(slotModelTypeStats).Data(n2, 0), searchstring) > 0 Or InStr(data.StringListObj(slotModelTypeStats).Data(n2, 0), theater) > 0 Then
                                        modChoiceChoiceSlot = Val(data.StringListObj(slotModelTypeStats).Data(n2, 1))
                                        modChoiceChoiceSlotReplace = Val(data.StringListObj(slotModelTypeStats).Data(n2, 7))
                                        modChoiceChoiceToSlot = Val(data.StringListObj(slotModelTypeStats).Data(n2, 8))

                                        If modelTypeIdChoice = modChoiceChoiceSlotReplace And sfTypeId = modChoiceChoiceToSlot Then
                                            Continue For
                                        End If

                                        'defining some stats
                                        If modChoiceChoiceSlotReplace = 0 And modChoiceChoiceToSlot = 0 Then
                                            ' And binds tighter than Or, so slot 6 is summed in
                                            ' every group and slot 5 only in group 3. SIZE then
                                            ' takes the running total, so later logic strings see
                                            ' it.
                                            If modChoiceChoiceSlot = 6 Or modChoiceChoiceSlot = 5 And challengergroup = 3 Then
                                                newLogic = data.StringListObj(slotModelTypeStats).Data(n2, 2)
                                                logic = TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, newLogic, 0, Nothing)
                                                modelstats(modChoiceChoiceSlot) += logic
                                                data.StringListObj(slotFlagInstructions).SetData(0, "SIZE", 1, modelstats(modChoiceChoiceSlot), True)
                                            End If

                                        End If
                                    End If

                                Next
                                ' Second stats pass applies rows bound to this candidate, whose
                                ' columns 7 and 8 equal its column 1 and 2 ids. Each sets its slot
                                ' to the evaluated value, replacing anything summed before.
                                For n3 As Integer = 0 To data.StringListObj.Item(slotModelTypeStats).Length


                                    If InStr(data.StringListObj(slotModelTypeStats).Data(n3, 0), searchstring) > 0 Or InStr(data.StringListObj(slotModelTypeStats).Data(n3, 0), theater) > 0 Then

                                        modChoiceChoiceSlot = Val(data.StringListObj(slotModelTypeStats).Data(n3, 1))
                                        modChoiceChoiceSlotReplace = Val(data.StringListObj(slotModelTypeStats).Data(n3, 7))
                                        modChoiceChoiceToSlot = Val(data.StringListObj(slotModelTypeStats).Data(n3, 8))
                                        If modelTypeIdChoice = modChoiceChoiceSlotReplace And sfTypeId = modChoiceChoiceToSlot Then
                                            newLogic = data.StringListObj(slotModelTypeStats).Data(n3, 2)
                                            logic = TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, newLogic, 0, Nothing)

                                            modelstats(modChoiceChoiceSlot) = logic
                                            ' The transport slot from column 9 gains the column 10
                                            ' strength once for each bound row that matches, so
                                            ' three matching rows add it three times.
                                            If employedTransport > 0 Then
                                                modelstats(employedTransport) += modChoiceMinStrength
                                            End If
                                        Else

                                        End If
                                    End If

                                Next

                                'ADJUST THE WEIGHT RELATED ON COMBAT STATS  OR A NAVAL OR AIR UNIT
                                'general combatstat judging

                                If modelstats(2) > 0 Then
                                    ' max_modela is an Integer, so each multiplication here and
                                    ' below is rounded to a whole number at once. Slot 2 acts as a
                                    ' percentage, then the weapon/armour score of slot 37 scales
                                    ' the result. Example: 1000 at 80 percent becomes 800 before
                                    ' the score.
                                    max_modela = max_modela * modelstats(2) / 100
                                    max_modela = max_modela * GetWeaponArmourScore(modelstats(37), -1)

                                    'armoured personel carriers/infantry fighting vehicles are armoured, but we dont want them to be mass produced. just cut their combat stats by 50%
                                    If lowBudgetVersion = False AndAlso modelTypeId >= 31 And modelTypeId <= 39 And modelTypeId <> 34 AndAlso sfTypeId >= 81 And sfTypeId <= 89 Then
                                        ' Halves the weight for model types 31 to 39 other than 34
                                        ' when the candidate id is 81 to 89, outside the
                                        ' low-budget version.
                                        max_modela = max_modela * 0.5
                                    End If
                                End If
                                ' Same scheme for slot 4, using the score of slot 38.
                                If modelstats(4) > 0 Then
                                    max_modela = max_modela * modelstats(4) / 100
                                    max_modela = max_modela * GetWeaponArmourScore(-1, modelstats(38))

                                End If
                                If unitGroup = 1 Or unitGroup = 3 Or unitGroup = 4 Then
                                    If modelstats(3) > 0 Then
                                        ' Transport need grows with enemy strength: half of maxAT
                                        ' times slot 6, plus twice maxCombatantStrength. The
                                        ' weight is then multiplied twice by the ratio of the
                                        ' smaller to the larger of need and capacity (slot 3), so
                                        ' missing the need on either side costs weight. Example:
                                        ' maxAT 100, slot 6 of 2 and maxCombatantStrength 70 give
                                        ' a need of 240; a capacity of 120 turns 1000 into 500,
                                        ' then 250.
                                        transportNeed = CInt(maxAT * modelstats(6) / 2) + maxCombatantStrength * 2
                                        If transportNeed > modelstats(3) Then
                                            'decreases desireability in favor of a better mode..
                                            max_modela = max_modela * (modelstats(3) / transportNeed)
                                            max_modela = max_modela * (modelstats(3) / transportNeed)

                                        Else
                                            max_modela = max_modela * (transportNeed / modelstats(3))
                                            max_modela = max_modela * (transportNeed / modelstats(3))

                                        End If

                                    End If

                                End If

                                ' Size penalty in passes 1 and 2 for units without capacity. The
                                ' average is the pass-0 top capacity spread over the other groups,
                                ' times 0.8, and larger sizes get steeper cuts. Example: capacity
                                ' 300 with four groups gives 100, then 80. A size of 250 exceeds
                                ' 240 (three times) but not 320 (four times), so the weight is
                                ' multiplied by 0.01.
                                If modelstats(5) > 0 And choicegroupcount > 0 And modelstats(3) <= 0 Then
                                    If groupsWithChoices > 1 And bestAdjWeightTotal > 0 Then
                                        averageSize = bestAdjWeightTotal / (groupsWithChoices - 1)
                                        averageSize = averageSize * 0.8
                                        If modelstats(5) > averageSize * 4 Then
                                            max_modela = max_modela * 0.001
                                        ElseIf modelstats(5) > averageSize * 3 Then
                                            max_modela = max_modela * 0.01
                                        ElseIf modelstats(5) > averageSize * 2.5 Then
                                            max_modela = max_modela * 0.075
                                        ElseIf modelstats(5) > averageSize * 2 Then
                                            max_modela = max_modela * 0.2
                                        ElseIf modelstats(5) > averageSize * 1.5 Then
                                            max_modela = max_modela * 0.5
                                        ElseIf modelstats(5) > averageSize * 1.3 Then
                                            max_modela = max_modela * 0.62
                                        ElseIf modelstats(5) > averageSize * 1.1 Then
                                            max_modela = max_modela * 0.76
                                        ElseIf modelstats(5) > averageSize * 0.9 Then
                                            max_modela = max_modela * 0.85
                                        ElseIf modelstats(5) > averageSize * 0.7 Then
                                            max_modela = max_modela * 0.9
                                        ElseIf modelstats(5) > averageSize * 0.5 Then
                                            max_modela = max_modela * 0.95
                                        Else
                                            max_modela = max_modela * 0.8
                                        End If
                                    End If
                                End If

                                ' In pass 0 the weight becomes the capacity; the steps below still
                                ' run, but pass 0 stores modelstats(3) itself rather than
                                ' max_modela.
                                If choicegroupcount = 0 Then
                                    max_modela = modelstats(3)
                                End If

                                ' Baseline for the strength step and the clamp that follows it.
                                weightBeforeStrength = max_modela
                                ownStrength = Val(data.StringListObj(strengthListNr).GetData(0, sfTypeId, 1))

                                ' ownStrength is this design's own strength from the
                                ' strengthListNr list. A design whose modelstats(2) exceeds
                                ' modelstats(4) is measured against maxAT, the reverse case
                                ' against maxCombatantStrength, and equal values skip this step.
                                ' Either way the weight is multiplied by the squared ratio of the
                                ' smaller to the larger value. Example with maxAT 100: own
                                ' strength 200 gives 0.25, and so does own strength 50.
                                If ownStrength > 0 And (unitGroup = 1 Or unitGroup = 3 Or unitGroup = 4) Then
                                    If modelstats(2) > modelstats(4) Then
                                        If maxAT < 20 Then
                                            maxAT = 20
                                        End If
                                        If maxAT > 0 Then
                                            If ownStrength > maxAT Then
                                                max_modela = max_modela * maxAT / ownStrength
                                                max_modela = max_modela * maxAT / ownStrength
                                            Else

                                                ' Own strength is floored at a tenth of the
                                                ' reference, so the squared factor stays at or above
                                                ' about 0.01.
                                                If ownStrength < CInt(maxAT / 10) Then
                                                    ownStrength = CInt(maxAT / 10)
                                                End If
                                                max_modela = max_modela * (ownStrength / maxAT) * (ownStrength / maxAT)
                                            End If
                                        End If
                                    ElseIf modelstats(4) > modelstats(2) Then
                                        If maxCombatantStrength < 20 Then
                                            maxCombatantStrength = 20
                                        End If
                                        If maxCombatantStrength > 0 Then
                                            If ownStrength > maxCombatantStrength Then
                                                max_modela = max_modela * maxCombatantStrength / ownStrength
                                                max_modela = max_modela * maxCombatantStrength / ownStrength
                                            Else
                                                If ownStrength < CInt(maxCombatantStrength / 10) Then
                                                    ownStrength = CInt(maxCombatantStrength / 10)
                                                End If
                                                max_modela = max_modela * (ownStrength / maxCombatantStrength) * (ownStrength / maxCombatantStrength)
                                            End If
                                        End If
                                    End If
                                End If

                                ' Clamps the strength-adjusted weight to between a fifth and three
                                ' times the baseline, then blends it 3:1 with the baseline.
                                ' Example: baseline 400 with an adjusted 25 is raised to 80,
                                ' giving (240 + 400) / 4 = 160.
                                If max_modela > weightBeforeStrength * 3 Then
                                    max_modela = weightBeforeStrength * 3
                                End If

                                If max_modela < weightBeforeStrength / 5 Then
                                    max_modela = weightBeforeStrength / 5
                                End If
                                max_modela = (max_modela + max_modela + max_modela + weightBeforeStrength) / 4

                                ' A fixed 1.75 boost for sfTypeId 132 when the Designer value is
                                ' 205 or more.
                                If CInt(Val(TGame.Data.Designer)) >= 205 AndAlso sfTypeId = 132 Then
                                    max_modela = max_modela * 1.75
                                End If
                                ' Choice-type-2 candidates whose sfTypeId is below
                                ' requireWinterTech get weight 0; with a threshold of 22, id 21 is
                                ' dropped and 22 kept.
                                If groupChoiceTypes(challengergroup) = 2 AndAlso requireWinterTech > sfTypeId Then
                                    max_modela = 0
                                End If
                                ' Pattern for the resource blocks below: production / (2 + need)
                                ' of one item is rounded to a whole number before use, so the
                                ' multiplier moves in steps, base + n/2, capped at 3. Example for
                                ' item 2: production 10 and need 3 give 2, so 0.5 + 1 = 1.5. A
                                ' ratio that rounds to 0 leaves only the base.
                                If modelstats(402) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(2) / (2 + ecoAi.itemNeed(2))))
                                    resultAdjRoundMulti = 0.5! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                End If
                                ' Same pattern on item 8, base 0.5.
                                If modelstats(403) > 0 Then

                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(8) / (2 + ecoAi.itemNeed(8))))
                                    resultAdjRoundMulti = 0.5! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                End If


                                ' Item 4 with base 0.25, then cut by the item's surplus
                                ' (production minus need) in tiers set by the size of slot 203.
                                ' The tiers stack, because a larger slot value also meets every
                                ' smaller threshold. Example: slot 203 of 50 with a surplus of 25
                                ' takes 0.33 and 0.2, about 0.066 of the base, and a surplus under
                                ' 10 zeroes it.
                                If modelstats(203) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(4) / (2 + ecoAi.itemNeed(4))))
                                    resultAdjRoundMulti = 0.25! + resultAdjRoundMulti / 2
                                    If modelstats(203) >= 50 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 50 Then
                                        resultAdjRoundMulti *= 0.33!
                                    End If
                                    If modelstats(203) >= 50 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 30 Then
                                        resultAdjRoundMulti *= 0.2!
                                    End If
                                    If modelstats(203) >= 50 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 10 Then
                                        resultAdjRoundMulti *= 0!  'cant get this getting too low
                                    End If
                                    If modelstats(203) >= 20 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 20 Then
                                        resultAdjRoundMulti *= 0.33!
                                    End If
                                    If modelstats(203) >= 20 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 10 Then
                                        resultAdjRoundMulti *= 0.2!
                                    End If
                                    If modelstats(203) >= 20 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 5 Then
                                        resultAdjRoundMulti *= 0!  'cant get this getting too low
                                    End If
                                    If modelstats(203) >= 10 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 10 Then
                                        resultAdjRoundMulti *= 0.33!
                                    End If
                                    If modelstats(203) >= 10 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 5 Then
                                        resultAdjRoundMulti *= 0.2!
                                    End If
                                    If modelstats(203) >= 10 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 2 Then
                                        resultAdjRoundMulti *= 0!  'cant get this getting too low
                                    End If
                                    If modelstats(203) >= 4 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 4 Then
                                        resultAdjRoundMulti *= 0.2!
                                    End If
                                    If modelstats(203) >= 4 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 2 Then
                                        resultAdjRoundMulti *= 0.15!
                                    End If
                                    If modelstats(203) >= 4 And ecoAi.itemProduction(4) - ecoAi.itemNeed(4) < 1 Then
                                        resultAdjRoundMulti *= 0!  'cant get this getting too low
                                    End If

                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                End If
                                ' Item 13, base 0.25; zero whenever PM bombers are not allowed.
                                If modelstats(404) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(13) / (2 + ecoAi.itemNeed(13))))
                                    resultAdjRoundMulti = 0.25! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                    If allowPMBomber = False Then
                                        max_modela = 0

                                    End If
                                End If
                                ' Item 14, base 0.15; zero when rail is not allowed.
                                If modelstats(405) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(14) / (2 + ecoAi.itemNeed(14))))
                                    resultAdjRoundMulti = 0.15! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                    If allowRail = False Then
                                        max_modela = 0
                                    End If
                                End If
                                ' Item 4, base 0.15; zero when main is not allowed.
                                If modelstats(406) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(4) / (2 + ecoAi.itemNeed(4))))
                                    resultAdjRoundMulti = 0.15! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                    If allowMain = False Then
                                        max_modela = 0
                                    End If
                                End If
                                ' Item 3, base 0.35; zero when aux is not allowed.
                                If modelstats(407) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(3) / (2 + ecoAi.itemNeed(3))))
                                    resultAdjRoundMulti = 0.35! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                    If allowAux = False Then
                                        max_modela = 0

                                    End If

                                End If

                                ' Item 1, base 0.25, no category gate.
                                If modelstats(101) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(1) / (2 + ecoAi.itemNeed(1))))
                                    resultAdjRoundMulti = 0.25! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti

                                End If
                                ' Item 15, base 0.25. A multiplier under 1 is squared, so 0.25
                                ' becomes 0.0625 and 0.75 becomes 0.5625. The weight is zero when
                                ' truck artillery is not allowed.
                                If modelstats(102) > 0 Or modelstats(202) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(15) / (2 + ecoAi.itemNeed(15))))
                                    resultAdjRoundMulti = 0.25! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti < 1 Then resultAdjRoundMulti = resultAdjRoundMulti * resultAdjRoundMulti
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                    If allowTruckArti = False Then

                                        max_modela = 0

                                    End If
                                End If
                                ' Item 4 again with the same squaring; a candidate with slot 203
                                ' set passes through both this block and the tiered one above.
                                If modelstats(103) > 0 Or modelstats(203) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(4) / (2 + ecoAi.itemNeed(4))))
                                    resultAdjRoundMulti = 0.25! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti < 1 Then resultAdjRoundMulti = resultAdjRoundMulti * resultAdjRoundMulti
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                    If allowMain = False Then

                                        max_modela = 0

                                    End If
                                End If
                                ' Item 7, with base 0.66 + n/3 and a cap of 1, so this block can
                                ' only lower the weight. Example: n of 0 gives 0.66, and n of 1
                                ' gives 1.
                                If modelstats(301) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(7) / (2 + ecoAi.itemNeed(7))))
                                    resultAdjRoundMulti = 0.66! + resultAdjRoundMulti / 3
                                    If resultAdjRoundMulti > 1 Then resultAdjRoundMulti = 1
                                    max_modela = max_modela * resultAdjRoundMulti
                                End If
                                ' Item 15, where the squaring acts on the rounded ratio before the
                                ' 0.5 base is added; zero when truck artillery is not allowed.
                                If modelstats(302) > 0 Then
                                    resultAdjRoundMulti = CInt(Val(ecoAi.itemProduction(15) / (2 + ecoAi.itemNeed(15))))
                                    If resultAdjRoundMulti < 1 Then resultAdjRoundMulti = resultAdjRoundMulti * resultAdjRoundMulti
                                    resultAdjRoundMulti = 0.5! + resultAdjRoundMulti / 2
                                    If resultAdjRoundMulti > 3 Then resultAdjRoundMulti = 3
                                    max_modela = max_modela * resultAdjRoundMulti
                                    If allowTruckArti = False Then

                                        max_modela = 0

                                    End If

                                End If

                                If choicegroupcount = 1 And modelstats(5) > 0 Then

                                End If

                                ' Pass 2 only: a type-24 candidate's capacity is compared with the
                                ' summed pass-1 sizes plus 15 percent, plus 10 per unit of slot 6.
                                ' Ratios above 1.1 are cut in steps, anything above 1 is capped at
                                ' 1, and a ratio below 1 scales the weight by itself. Example:
                                ' sizes of 200 and slot 6 of 2 give 250. Capacity 400 gives
                                ' 401/251, about 1.6, times 0.25, so 0.4. Capacity 290 gives about
                                ' 1.16, times 0.8, so about 0.93.
                                If choicegroupcount = 2 And modelstats(3) > 0 Then

                                    bestAdjWeight = maxSizeOfUnit * (1.15)
                                    bestAdjWeight = bestAdjWeight + modelstats(6) * 10

                                    resultAdjRoundMulti = (1 + modelstats(3)) / (bestAdjWeight + 1)

                                    If resultAdjRoundMulti > 2 Then

                                        resultAdjRoundMulti *= 0.05!
                                    ElseIf resultAdjRoundMulti > 1.75 Then

                                        resultAdjRoundMulti *= 0.1!

                                    ElseIf resultAdjRoundMulti > 1.5 Then

                                        resultAdjRoundMulti *= 0.25!
                                    ElseIf resultAdjRoundMulti > 1.25 Then

                                        resultAdjRoundMulti *= 0.6!

                                    ElseIf resultAdjRoundMulti > 1.1 Then

                                        resultAdjRoundMulti *= 0.8!

                                    ElseIf resultAdjRoundMulti < 1 Then
                                        resultAdjRoundMulti = resultAdjRoundMulti
                                    ElseIf resultAdjRoundMulti < 0.7 Then

                                        resultAdjRoundMulti = resultAdjRoundMulti * resultAdjRoundMulti
                                    ElseIf resultAdjRoundMulti < 0.5 Then


                                        resultAdjRoundMulti = resultAdjRoundMulti * resultAdjRoundMulti * resultAdjRoundMulti

                                    End If
                                    If resultAdjRoundMulti > 1 Then
                                        resultAdjRoundMulti = 1
                                    End If
                                    max_modela = max_modela * resultAdjRoundMulti
                                End If


                                'add the thing to choicegroup
                                If choicegroupcount > 0 Then
                                    ' Passes 1 and 2 keep only candidates with a positive weight,
                                    ' logging each; the size goes along as the third value for the
                                    ' pick step.
                                    If max_modela > 0 Then
                                        ai.AddLog("-Choice: " + newModelInstructions + " (#" + sfTypeId.ToString + ") , weight: " + max_modela.ToString)
                                        iteration1List.Add(sfTypeId, max_modela, modelstats(5), 0, 0, 0, 0, True, False)
                                    End If
                                ElseIf choicegroupcount = 0 Then
                                    'for downwards compatibility
                                    iteration1List.Add(sfTypeId, modelstats(3), 0, 0, 0, 0, 0, True, False)
                                End If


                            End If
                        End If
                    Next

                    ' The pick: after ReverseSortHighSpeed the entry at index 0 is taken. Its size
                    ' is added to maxSizeOfUnit and the pair (group, sfTypeId) goes into the
                    ' result, so type-24 picks from pass 2 come after the others.
                    If choicegroupcount > 0 Then

                        If iteration1List.Counter > -1 Then
                            iteration1List.ReverseSortHighSpeed(False)
                            modelTypeIdChoice = iteration1List.Id(0)
                            maxSizeOfUnit += iteration1List.Data1(0)
                            modelChoices.Add(challengergroup, modelTypeIdChoice, 0, 0, 0, 0, 0, True, False)
                            ai.AddLog("=> choice was made for #" + modelTypeIdChoice.ToString + ".")
                            ai.AddLog("")

                        End If

                    End If

                    ' Pass 0 adds nothing to the result; it only records the top capacity for the
                    ' pass-1 size penalty, and with several type-24 groups the last one processed
                    ' sets it.
                    If choicegroupcount = 0 Then
                        If iteration1List.Counter > -1 Then
                            iteration1List.ReverseSortHighSpeed(False)
                            modelTypeIdChoice = iteration1List.Id(0)
                            bestAdjWeightTotal = iteration1List.Weight(0)
                        End If
                    End If

                End If

            Next

        Next
        ai.AddLog(" ------------------------------------------------------- ")

        Return modelChoices
    End Function


End Class
