' Runs one strategic AI turn for the regime in RegimeId. Run reads the regime's archetype,
' culture, difficulty and economy settings from string lists, sets shared rule variables, movement
' costs and production bonuses, and then takes one of three paths. Archetypes other than 1 seed
' city values and may hand off to a minor AI. Archetype 1 with no victory score stops early.
' Otherwise Run calls a fixed chain of analysis, economy, air and purchase steps and writes the
' resulting path weights and tax rates back to the regime keys. InitializeAir2 is one step in that
' chain and must run after the economic AI's Run1, because it reads that object's production and
' need figures.
Partial Public Class Shadow_Strategic_AI
    Public ai As DC2AIClass
    Public data As DataClass

    Public RegimeId As Integer

    ''' <summary>
    ''' Indexes into data.StringListObj; Run uses them to look up the culture, zone, regime and
    ''' game-key tables, so they must be set before Run is called.
    ''' </summary>
    Public slotCultureKey As Integer
    Public slotCulture As Integer
    Public slotZones As Integer
    Public slotZoneKeys As Integer
    Public slotRegimes As Integer
    Public slotGameKeys As Integer
    Public slotRegimeKeys As Integer

    ''' <summary>
    ''' Unit index of the regime's SHQ; -1 makes InitializeAir2 exit before it builds any air
    ''' matrix.
    ''' </summary>
    Public shqUnitNr As Integer

    ''' <summary>
    ''' The eight path weights are filled in by the step chain in Run (SetPaths and related steps),
    ''' then stored in the regime keys at the end of Run; pathWar_Offensive also selects
    ''' RuleVar(943).
    ''' </summary>
    Public pathTech_Military As Integer
    Public pathTech_Economy As Integer
    Public pathTech_Artillery As Integer
    Public pathEco_German As Integer
    Public pathEco_American As Integer
    Public pathEco_Soviet As Integer
    Public pathWar_Offensive As Integer
    Public pathWar_Defensive As Integer

    ''' <summary>
    ''' Air share relative to land, in whole percent; InitializeAir2 scales it down when fuel item 1
    ''' is short.
    ''' </summary>
    Public Air_Aircraft_AsPercentage_Of_Land As Integer
    ''' <summary>
    ''' The three air matrices are replaced by InitializeAir2 on each call; they are left empty when
    ''' air is disabled.
    ''' </summary>
    Public airTarget As AIMatrix
    Public airEnemyAirStrength As AIMatrix
    Public airEnemyFlakStrength As AIMatrix

    ''' <summary>
    ''' Returns 1 when the minor ant AI ran or when an archetype 1 regime has no victory score, and
    ''' 0 otherwise. Every numeric read goes through Val, so a missing or non-numeric cell reads as
    ''' 0.
    ''' </summary>
    Public Function Run() As Integer
        Dim EconomicControls, difficultyLevel As Integer
        Dim ai_Arch As Integer

        ai_Arch = CInt(Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 1)))

        ' Game key rows 42 and 56 hold the difficulty and economic-control settings;
        ' InitializeAir2 reads row 42 again itself.
        difficultyLevel = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2)))
        EconomicControls = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 56, 2)))

        Dim cultureId As Integer
        cultureId = CInt(Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 2)))

        Dim ai_Special As Integer
        ai_Special = CInt(Val(data.StringListObj(slotCulture).GetData(0, cultureId, 1)))

        Dim aiPeaceMode As Integer
        aiPeaceMode = CInt(Val(data.StringListObj(slotCultureKey).GetData2(0, cultureId, 1, "ZeroPop", 2)))

        Dim sl_SE_Data As Integer
        sl_SE_Data = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        Dim designer As Integer = 0
        ' The designer value only counts when the data's Designer number is at least 209;
        ' otherwise it stays 0 and the designer 11/12 production bonus below never applies.
        If CInt(Val(DrawMod.TGame.Data.Designer)) >= 209 Then
            designer = CInt(Val(DrawMod.TGame.Data.StringListObj(sl_SE_Data).GetData(0, cultureId, 6)))
        End If

        ' These two are cleared before the loop, so they keep the value set by the last AI regime.
        ' Every AI regime gets the same values because they depend only on the difficulty.
        data.RuleVar(995) = 0
        data.RuleVar(993) = 0

        Dim i, j, k, cityZoneID, zoneOwner, cityLoc, cityVpValue, cityLevel, victoryScore As Integer
        Dim c As Coordinate
        Dim oldRuleVar941 As Single
        Dim oldDebugOn As Boolean
        Dim ecoAi As Shadow_Economic_AI

        'calc regime AI help values
        For i = 1 To data.RegimeCounter
            data.RegimeObj(i).AIHelpMove = 0
            data.RegimeObj(i).AIHelpCombat = 0
            If data.RegimeObj(i).AI Then
                If difficultyLevel = 0 Then
                    data.RegimeObj(i).AIHelpMove = 0
                    data.RegimeObj(i).AIHelpCombat = 0
                ElseIf difficultyLevel = 10 Then
                    data.RegimeObj(i).AIHelpMove = 0
                    data.RegimeObj(i).AIHelpCombat = 0
                    data.RuleVar(995) = 2
                ElseIf difficultyLevel = 20 Then
                    data.RegimeObj(i).AIHelpMove = 10
                    data.RegimeObj(i).AIHelpCombat = 10
                    data.RuleVar(995) = 2
                    data.RuleVar(993) = 1
                ElseIf difficultyLevel >= 30 Then
                    data.RegimeObj(i).AIHelpMove = 20
                    data.RegimeObj(i).AIHelpCombat = 20
                    data.RuleVar(995) = 1
                    data.RuleVar(993) = 1
                End If
            End If
        Next i


        'set ZOC costs for AI
        For j = 0 To data.LandscapeTypeCounter
            data.LandscapeTypeObj(j).MoveCost(50) = 1
            If data.LandscapeTypeObj(j).MoveCost(8) > 1 Then data.LandscapeTypeObj(j).MoveCost(50) = data.LandscapeTypeObj(j).MoveCost(8)
            If aiPeaceMode > 0 Then data.LandscapeTypeObj(j).MoveCost(50) = 1
        Next j
        For j = 0 To data.RoadTypeCounter
            data.RoadTypeObj(j).MoveCostOverrule(50) = 1
            If data.RoadTypeObj(j).MoveCostOverrule(8) > 1 Then data.RoadTypeObj(j).MoveCostOverrule(50) = data.RoadTypeObj(j).MoveCostOverrule(8)
            If aiPeaceMode > 0 Then data.RoadTypeObj(j).MoveCostOverrule(50) = 1
        Next j
        For j = 0 To data.RiverTypeCounter
            data.RiverTypeObj(j).MovePenalty(50) = 0
            If data.RiverTypeObj(j).MovePenalty(8) > 0 Then data.RiverTypeObj(j).MovePenalty(50) = data.RiverTypeObj(j).MovePenalty(8)
            If aiPeaceMode > 0 Then data.RiverTypeObj(j).MovePenalty(50) = 0
        Next j

        'default values
        data.RuleVar(913) = 0
        data.RuleVar(521) = 1
        data.RuleVar(343) = 0
        data.RuleVar(520) = 1
        data.RuleVar(512) = 1
        data.RuleVar(335) = 10
        data.RuleVar(961) = 1
        data.RuleVar(962) = 0
        data.RuleVar(931) = 4
        data.RuleVar(99) = 50
        data.RuleVar(967) = 3
        data.RuleVar(968) = 4
        data.RuleVar(940) = 1
        data.RuleVar(963) = 0
        data.RuleVar(941) = 0
        data.RuleVar(948) = 0

        ai.VAR_DEBUG_ON = False
        ' Debug mode applies only on turn 3, and only once the round is past the editor's
        ' debugAiOnlyTillRound. It hides AI moves and switches on the AI debug flag and
        ' RuleVar(941).
        If data.Turn = 3 And DrawMod.TGame.EventRelatedObj.Helper_IsDebug() AndAlso DrawMod.TGame.EditObj.debugAiOnlyTillRound < data.Round Then
            data.DontShowAIMove = True
            data.RuleVar(941) = 1
            ai.VAR_DEBUG_ON = True
        End If
        data.RuleVar(709) = 0
        If DrawMod.TGame.EventRelatedObj.Helper_IsDebug() And DrawMod.TGame.SuperAdminRights Then
        End If

        data.RuleVar(919) = 0
        data.RuleVar(920) = 0
        data.RuleVar(923) = 0
        data.RuleVar(924) = 0
        data.RuleVar(922) = 0
        data.RuleVar(969) = 0
        data.RegimeObj(data.Turn).ProdBonus = 0

        ' Archetype 1 takes production bonus 100 or 250 from the economic-control setting, and a
        ' round-based schedule of RuleVar 919–924. For example, round 15 falls in the Round < 22
        ' band: 4, 3, 20, 15, 2.
        If ai_Arch = 1 Then
            If EconomicControls = 1 Then data.RegimeObj(data.Turn).ProdBonus = 100
            If EconomicControls = 2 Then data.RegimeObj(data.Turn).ProdBonus = 250
            data.RuleVar(969) = 8
            If DrawMod.TGame.Data.Round <= 5 Then
                data.RuleVar(919) = 0
                data.RuleVar(920) = 0
                data.RuleVar(922) = 20
                data.RuleVar(923) = 0
                data.RuleVar(924) = 0
            ElseIf DrawMod.TGame.Data.Round < 13 Then
                data.RuleVar(919) = 4
                data.RuleVar(920) = 2
                data.RuleVar(922) = 20
            ElseIf DrawMod.TGame.Data.Round < 22 Then
                data.RuleVar(919) = 4
                data.RuleVar(920) = 3
                data.RuleVar(922) = 20
                data.RuleVar(923) = 15
                data.RuleVar(924) = 2
            ElseIf DrawMod.TGame.Data.Round < 35 Then
                data.RuleVar(919) = 4
                data.RuleVar(920) = 3
                data.RuleVar(922) = 20
                data.RuleVar(923) = 15
                data.RuleVar(924) = 3
            ElseIf DrawMod.TGame.Data.Round < 50 Then
                data.RuleVar(919) = 3
                data.RuleVar(920) = 3
                data.RuleVar(922) = 20
                data.RuleVar(923) = 15
                data.RuleVar(924) = 4
            Else
                data.RuleVar(919) = 2
                data.RuleVar(920) = 3
                data.RuleVar(922) = 20
                data.RuleVar(923) = 15
                data.RuleVar(924) = 5
            End If
        ElseIf ai_Arch = 2 Then
        End If

        data.RuleVar(921) = 0
        ' From here RuleVar(993) is 1 for every regime, whatever the difficulty branch set; the
        ' block for archetypes other than 1 later sets it to 0.
        data.RuleVar(993) = 1

        'set other variables
        data.RuleVar(939) = 9
        data.RuleVar(932) = 4
        data.RuleVar(933) = 11

        'start default general AI modifiers
        data.RuleVar(917) = 0
        data.RuleVar(918) = 0
        data.RuleVar(962) = 1

        ' 943 and 942 get default multipliers here. The branch for archetypes other than 1
        ' replaces them, and for archetype 1 RuleVar(943) is replaced again after the step chain,
        ' from pathWar_Offensive.
        data.RuleVar(943) = 1.25
        data.RuleVar(942) = 0.8

        data.RuleVar(917) = 0
        data.RuleVar(918) = 0

        data.RuleVar(3) = 250
        data.RuleVar(51) = 150
        data.RuleVar(52) = 180
        data.RuleVar(53) = 210

        data.RuleVar(748) = 1
        data.RuleVar(958) = 0
        data.RuleVar(980) = 0
        data.RuleVar(981) = 0

        ' Every archetype other than 1 ends inside this block. It sets its own rule values, seeds
        ' city values into the AIVP matrix, and for archetypes 4, 2 and 3 runs a minor AI; no path
        ' reaches the full strategic chain below.
        If ai_Arch <> 1 Then
            If ai_Arch = 2 Then
                ' With economic controls on, archetype 2 gets bonus 100. Designer 11 or 12 raises
                ' this to 250 and also gives 100 when the controls are off.
                If EconomicControls = 1 Then data.RegimeObj(data.Turn).ProdBonus = 100
                If EconomicControls = 2 Then data.RegimeObj(data.Turn).ProdBonus = 100
                If designer = 11 Or designer = 12 Then
                    data.RegimeObj(data.Turn).ProdBonus = 100
                    If EconomicControls = 1 Then data.RegimeObj(data.Turn).ProdBonus = 250
                    If EconomicControls = 2 Then data.RegimeObj(data.Turn).ProdBonus = 250
                End If
            End If

            data.RuleVar(943) = 1.33
            data.RuleVar(942) = 0.66
            data.RuleVar(917) = 1
            data.RuleVar(918) = 1
            data.RuleVar(939) = 2
            data.RuleVar(993) = 0
            data.RuleVar(962) = 2
            data.RuleVar(932) = 6
            data.RuleVar(933) = 24

            data.RuleVar(917) = 1
            data.RuleVar(918) = 1
            data.RuleVar(919) = 3
            data.RuleVar(920) = 3
            data.RuleVar(922) = 9
            data.RuleVar(923) = 9
            data.RuleVar(924) = 4
            data.RuleVar(921) = 0

            data.RuleVar(3) = 400
            data.RuleVar(51) = 300
            data.RuleVar(52) = 333
            data.RuleVar(53) = 366

            ' Each zone row gives its id (column 0), owner (column 8) and location id (column 6).
            ' Only rows whose location id is positive and resolves to a real location add value.
            For k = 0 To data.StringListObj(slotZones).Length
                cityZoneID = CInt(Val(data.StringListObj(slotZones).Data(k, 0)))
                zoneOwner = CInt(Val(data.StringListObj(slotZones).Data(k, 8)))
                cityLoc = CInt(Val(data.StringListObj(slotZones).Data(k, 6)))
                cityVpValue = 0
                If zoneOwner = RegimeId Then
                    If cityLoc > 0 Then
                        cityLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(cityLoc)
                        If cityLoc > -1 Then
                            cityLevel = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, cityZoneID, 1, "city", 2)))
                            ' Own cities start at 10 plus 3 per city level. For example, level 3
                            ' gives 19, doubled to 38. That 38 is added to the city's AIVP, and
                            ' CInt(38/4)=CInt(9.5)=10 is added to the hex VP, since .NET rounds
                            ' halves to even.
                            cityVpValue = 10 + (cityLevel * 3)
                            For j = 1 To 6
                                ' Each on-map neighbour has its AIVP set (not added) to 2 and its
                                ' hex VP raised by 2. A neighbour that is itself an own city
                                ' handled later still adds its own value on top.
                                c = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(data.LocObj(cityLoc).X, data.LocObj(cityLoc).Y, 0, j)
                                If c.onmap Then
                                    data.RegimeObj(data.Turn).AIVP(0).Value(c.x, c.y) = 2
                                    data.MapObj(0).HexObj(c.x, c.y).VP = data.MapObj(0).HexObj(c.x, c.y).VP + 2
                                End If
                            Next j
                            cityVpValue = cityVpValue * 2
                            data.RegimeObj(data.Turn).AIVP(0).Value(data.LocObj(cityLoc).X, data.LocObj(cityLoc).Y) = data.RegimeObj(data.Turn).AIVP(0).Value(data.LocObj(cityLoc).X, data.LocObj(cityLoc).Y) + cityVpValue
                            data.MapObj(0).HexObj(data.LocObj(cityLoc).X, data.LocObj(cityLoc).Y).VP = data.MapObj(0).HexObj(data.LocObj(cityLoc).X, data.LocObj(cityLoc).Y).VP + CInt(cityVpValue / 4)
                        End If
                    End If
                Else
                    If cityLoc > 0 Then
                        cityLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(cityLoc)
                        If cityLoc > -1 Then
                            cityLevel = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, cityZoneID, 1, "city", 2)))
                            ' Cities not owned by this regime get 5 plus 2 per level, assigned
                            ' rather than added. For example, level 3 gives 11.
                            cityVpValue = 5 + (cityLevel * 2)
                            data.RegimeObj(data.Turn).AIVP(0).Value(data.LocObj(cityLoc).X, data.LocObj(cityLoc).Y) = cityVpValue
                        End If
                    End If
                End If
            Next k

            ' Archetype 4 runs the ant-style minor AI and returns 1. Archetypes 2 and 3 run the
            ' other minor AI and return 0, as do all remaining archetypes after seeding.
            If ai_Arch = 4 Then
                Dim new_run As New Shadow_MinorAntAI(ai)
                new_run.Run()
                new_run = Nothing
                Return 1
            End If
            If ai_Arch = 2 Or ai_Arch = 3 Then
                Dim new_run As New Shadow_Minor(ai)
                new_run.Run()
                new_run = Nothing
            End If
            Return 0
        End If

        If ai_Arch = 1 Then
            ' An archetype 1 regime with a victoryScore below 1 (including a missing key) returns
            ' 1 before any analysis, so its path weights and taxes are not rewritten this turn.
            victoryScore = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "victoryScore", 2)))
            If victoryScore < 1 Then
                Return 1
            End If
        End If

        ' RuleVar(941) is forced to 1 for the duration of the step chain and restored afterwards,
        ' together with the debug flag, so the chain's setting does not carry past Run.
        oldRuleVar941 = data.RuleVar(941)
        data.RuleVar(941) = 1
        oldDebugOn = ai.VAR_DEBUG_ON

        ' The combat matrix and temporary unit powers are built before the analysis steps that
        ' follow.
        ai.MakeCombatMatrix(True)
        SetRegimeCombatMatrix()
        ai.SetTempUnitPowerAndVarDefensiveMod()
        If ai.game.EventRelatedObj.Helper_NavyEnabled() Then
            DoOceansAnalysis()
        End If
        GetSHQgroupsAndStagesAndOobAndSHQchanges()
        SetStrategicAnalysis()
        DisbandExcessTroops()
        SetModelQualities()
        InitializeAir()
        SetOOBratingList()
        LeaderStuff()
        PlayCards()

        ' The economic AI is built with a reference back to this object, so it can use these
        ' fields. Its Run1 must come before InitializeAir2, SetPaths and BuyTechModelsOobs, which
        ' read its results. SetModelQualities is run again after the purchases, and Run2 comes
        ' last.
        ecoAi = New Shadow_Economic_AI(ai, Me)
        ecoAi.Run1()
        InitializeAir2(ecoAi)
        SetPaths(ecoAi)
        BuyTechModelsOobs(ecoAi)
        SetModelQualities()
        SetHQs()
        ecoAi.Run2()
        FireICBMs()
        SpecialDebugLogs()

        data.RuleVar(941) = oldRuleVar941
        ai.VAR_DEBUG_ON = oldDebugOn
        ecoAi = Nothing

        ' The final aggression multiplier steps down with pathWar_Offensive. For example, 70 falls
        ' in the >65 band and gives 1.1, while 10 or below gives 0.6.
        data.RuleVar(943) = 1
        If pathWar_Offensive > 80 Then
            data.RuleVar(943) = 1.2
        ElseIf pathWar_Offensive > 65 Then
            data.RuleVar(943) = 1.1
        ElseIf pathWar_Offensive > 50 Then
            data.RuleVar(943) = 1
        ElseIf pathWar_Offensive > 30 Then
            data.RuleVar(943) = 0.9
        ElseIf pathWar_Offensive > 10 Then
            data.RuleVar(943) = 0.75
        Else
            data.RuleVar(943) = 0.6
        End If

        ' The path weights are written under the current turn regime's id, not RegimeId. The final
        ' True argument is passed through to SetData2 for each key.
        data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "pathEco_American", 2, pathEco_American, True)
        data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "pathEco_Soviet", 2, pathEco_Soviet, True)
        data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "pathEco_German", 2, pathEco_German, True)
        data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "pathTech_Artillery", 2, pathTech_Artillery, True)
        data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "pathTech_Economy", 2, pathTech_Economy, True)
        data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "pathTech_Military", 2, pathTech_Military, True)
        data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "pathWar_Defensive", 2, pathWar_Defensive, True)
        data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "pathWar_Offensive", 2, pathWar_Offensive, True)

        ' Tax rates follow difficulty: 40 and up gives 50, 20–39 gives 40, 10–19 gives 30, and
        ' anything lower gives 20. Income tax and sales tax always match.
        If difficultyLevel >= 40 Then
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "incomeTax", 2, 50, True)
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "salesTax", 2, 50, True)
        ElseIf difficultyLevel >= 30 Then
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "incomeTax", 2, 40, True)
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "salesTax", 2, 40, True)
        ElseIf difficultyLevel >= 20 Then
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "incomeTax", 2, 40, True)
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "salesTax", 2, 40, True)
        ElseIf difficultyLevel >= 10 Then
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "incomeTax", 2, 30, True)
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "salesTax", 2, 30, True)
        Else
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "incomeTax", 2, 20, True)
            data.StringListObj(slotRegimeKeys).SetData2(0, data.RegimeObj(data.Turn).id, 1, "salesTax", 2, 20, True)
        End If

        Return 0

    End Function


    ''' <summary>
    ''' Builds three maps for the air planner from units whose relation value to the current regime
    ''' is 0: flak coverage, air-strike reach and airbase targets. Detection is randomised, and the
    ''' AI's air share is scaled by fuel supply first.
    ''' </summary>
    Public Sub InitializeAir2(ByRef ecoAi As Shadow_Economic_AI)
        Dim rnd1 As System.Random
        Dim xloop, yloop, c1, r1, x1, y1, aiDifficulty, airdef, targetqty As Integer
        Dim loopAirs As Integer
        Dim losmod As Integer
        Dim airmatrix As AIMatrix
        Dim slot, j1, k1, range, x2, y2, qty As Integer

        Const sub_name As String = "8602b_AI_InitializeAir2"
        aiDifficulty = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2))) 'get difficulty ai from mod

        ' The log is cleared here but written only at the end, so the two early exits leave their
        ' log lines unwritten.
        ai.ClearLog()

        c1 = data.MapObj(0).MapWidth
        r1 = data.MapObj(0).MapHeight

        If shqUnitNr = -1 Then Exit Sub

        Dim a1Production As Integer = ecoAi.itemProduction(1)
        Dim a1Need As Integer = ecoAi.itemNeed(1)
        ' The reserve counts half the weight of item 1 held by the SHQ.
        Dim a1Reserve As Integer = CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) / 2)
        Dim reserveRatio As Single = 1

        ' With no need, the share is left alone, which also keeps the reserveRatio division from
        ' dividing by zero.
        If a1Need > 0 Then
            ' If the need is more than twice the production, the share is cut by 0.8. The share is
            ' an Integer, so the product is rounded back: 50 gives 40, 33 gives 26.
            If a1Need > a1Production * 2 Then
                Air_Aircraft_AsPercentage_Of_Land *= 0.8F
                ai.AddLog("Oil Shortage Modifier due to Need being 2x higher than Prod = 0.8")
                ai.AddLog("Adjusted Air_Aircraft_Of_Land% = " & Air_Aircraft_AsPercentage_Of_Land.ToString())
            End If
            ' Dividing two Integers with / gives a floating result. For example, reserve 30 and
            ' need 60 give 0.5, so a 40% share becomes 20; a ratio of 1 or more changes nothing.
            reserveRatio = a1Reserve / a1Need
            If reserveRatio < 1 Then
                Air_Aircraft_AsPercentage_Of_Land *= reserveRatio
                ai.AddLog("Oil Shortage Modifier due to SHQ reserves vs Need = " & reserveRatio.ToString())
                ai.AddLog("Adjusted Air_Aircraft_Of_Land% = " & Air_Aircraft_AsPercentage_Of_Land.ToString())
            End If
        End If

        ' The matrices are reset before the air check, so a disabled air game leaves them empty
        ' rather than holding last turn's data.
        airTarget = New AIMatrix(DrawMod.TGame.DC2AIObj)
        airEnemyAirStrength = New AIMatrix(DrawMod.TGame.DC2AIObj)
        airEnemyFlakStrength = New AIMatrix(DrawMod.TGame.DC2AIObj)
        If Not DrawMod.TGame.EventRelatedObj.Helper_AirEnabled() Then
            Exit Sub
        End If

        airmatrix = New AIMatrix(DrawMod.TGame.DC2AIObj)
        qty = 0
        targetqty = 0
        ' The seed mixes game id, regime id and round, so replaying the same turn gives the same
        ' detection rolls.
        rnd1 = New Random(data.GameID + data.RegimeObj(data.Turn).id * 1000 + data.Round * 154)
        losmod = 0

        For loopAirs = 0 To data.UnitCounter
            ' Each of the three passes uses the same filter: non-predefined units with a
            ' Historical value of at least 0, a regime, and relation value 0 to the current
            ' regime.
            If data.UnitObj(loopAirs).PreDef = -1 And data.UnitObj(loopAirs).Historical > -1 Then
                If data.UnitObj(loopAirs).Regime > -1 Then
                    If data.RegimeObj(data.Turn).RegimeRel(data.UnitObj(loopAirs).Regime) = 0 Then
                        For k1 = 0 To data.UnitObj(loopAirs).SFCount
                            slot = data.UnitObj(loopAirs).SFList(k1)
                            j1 = data.SFObj(slot).Type
                            ' A subformation counts as flak if it has an AA range or a positive
                            ' role score 12; with range 0 it only covers its own hex.
                            If data.SFTypeObj(j1).AARange > 0 Or data.SFTypeObj(j1).AIRoleScore(12) > 0 Then
                                range = data.SFTypeObj(j1).AARange
                                x1 = data.UnitObj(loopAirs).X
                                y1 = data.UnitObj(loopAirs).Y
                                ' Flak strength is the average attack times 10, times power points
                                ' and quantity, scaled by readiness as a percentage.
                                airdef = CInt(data.SFTypeObj(j1).TempAvgCombatMatrixAtt * 10 * data.SFTypeObj(j1).PowerPts * data.SFObj(slot).Qty * data.SFObj(slot).Rdn / 100)
                                ' The detection threshold is -2×difficulty plus a roll from -50 to
                                ' 49. At difficulty 0 it runs from -50 to 49; at 30 it runs from
                                ' -110 to -11. A hex needs more recon points than the threshold,
                                ' so higher difficulty reveals more.
                                losmod = aiDifficulty * -2 + rnd1.Next(0, 100) - 50
                                If data.MapObj(0).HexObj(x1, y1).ReconPts(data.Turn) > losmod Then
                                    ' The square scan is cut down to a hex radius by Distance.
                                    ' Rows outside the map are skipped, and columns wrap around
                                    ' the map width. For example, with width 99, x = -1 becomes
                                    ' 99.
                                    For xloop = x1 - range To x1 + range
                                        For yloop = y1 - range To y1 + range
                                            x2 = xloop
                                            y2 = yloop
                                            If y2 >= 0 And y2 <= data.MapObj(0).MapHeight Then
                                                If x2 > data.MapObj(0).MapWidth Then x2 = x2 - (data.MapObj(0).MapWidth + 1)
                                                If x2 < 0 Then x2 = data.MapObj(0).MapWidth + 1 + x2
                                                If DrawMod.TGame.HandyFunctionsObj.Distance(x1, y1, 0, x2, y2, 0, 9999) <= range Then
                                                    ' The unit's own hex gets half strength when it has
                                                    ' a range and 75% when range is 0; every other
                                                    ' covered hex gets full strength.
                                                    If range > 0 And x1 = x2 And y1 = y2 And range > 0 Then
                                                        airmatrix.Value(x2, y2) += CInt(airdef / 2)
                                                    ElseIf x1 = x2 And y1 = y2 And range = 0 Then
                                                        airmatrix.Value(x2, y2) += CInt(airdef * 0.75)
                                                    Else
                                                        airmatrix.Value(x2, y2) += airdef
                                                    End If
                                                    ' qty grows once for each covered hex, so the logged
                                                    ' count rises with the coverage area.
                                                    qty += data.SFObj(slot).Qty
                                                End If
                                            End If
                                        Next
                                    Next
                                End If
                            End If
                        Next k1

                    End If
                End If
            End If
        Next loopAirs
        airEnemyFlakStrength = airmatrix
        ai.AddLog("Flak # of subformations (individuals) = " & qty.ToString)

        airmatrix = New AIMatrix(DrawMod.TGame.DC2AIObj)
        qty = 0

        For loopAirs = 0 To data.UnitCounter
            If data.UnitObj(loopAirs).PreDef = -1 And data.UnitObj(loopAirs).Historical > -1 Then
                If data.UnitObj(loopAirs).Regime > -1 Then
                    If data.RegimeObj(data.Turn).RegimeRel(data.UnitObj(loopAirs).Regime) = 0 Then
                        For k1 = 0 To data.UnitObj(loopAirs).SFCount
                            slot = data.UnitObj(loopAirs).SFList(k1)
                            j1 = data.SFObj(slot).Type
                            If data.SFTypeObj(j1).Theater = 2 Then
                                ' Strike reach is the unit's air range × 0.66 × readiness. For
                                ' example, range 10 at readiness 80 gives CInt(5.28)=5 hexes.
                                range = ai.game.HandyFunctionsObj.GetUnitAirRangeInHex(loopAirs)
                                range = CInt(range * 0.66 * (data.SFObj(slot).Rdn / 100))
                                x1 = data.UnitObj(loopAirs).X
                                y1 = data.UnitObj(loopAirs).Y
                                airdef = CInt(data.SFTypeObj(j1).TempAvgCombatMatrixAtt * 10 * data.SFObj(slot).Qty * data.SFObj(slot).Rdn / 100)
                                ' Strike strength is then scaled by the unit's tempAirAtt as a
                                ' percentage. qty counts each air subformation once, before the
                                ' detection roll.
                                airdef = CInt(airdef * data.UnitObj(loopAirs).tempAirAtt / 100)
                                qty += data.SFObj(slot).Qty
                                losmod = aiDifficulty * -2 + rnd1.Next(0, 100) - 50
                                If data.MapObj(0).HexObj(x1, y1).ReconPts(data.Turn) > losmod Then
                                    For xloop = x1 - range To x1 + range
                                        For yloop = y1 - range To y1 + range
                                            x2 = xloop
                                            y2 = yloop
                                            If y2 >= 0 And y2 <= data.MapObj(0).MapHeight Then
                                                If x2 > data.MapObj(0).MapWidth Then x2 = x2 - (data.MapObj(0).MapWidth + 1)
                                                If x2 < 0 Then x2 = data.MapObj(0).MapWidth + 1 + x2
                                                If DrawMod.TGame.HandyFunctionsObj.Distance(x1, y1, 0, x2, y2, 0, 9999) <= range Then
                                                    If x2 <> x1 Or y2 <> y1 Then
                                                        airmatrix.Value(x2, y2) += airdef
                                                    Else 'own airbase hex
                                                        ' The base hex itself gets only a quarter, so the
                                                        ' map weights where the aircraft can strike over
                                                        ' where they sit.
                                                        airmatrix.Value(x2, y2) += CInt(0.25 * airdef)
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Next

                                End If
                            End If
                        Next k1
                    End If
                End If
            End If
        Next loopAirs
        ai.AddLog("Air # of subformations (individuals) = " & qty.ToString)
        airEnemyAirStrength = airmatrix

        'enemy airbases
        airmatrix = New AIMatrix(DrawMod.TGame.DC2AIObj)
        qty = 0

        ' The third pass marks each detected air subformation once at its unit's hex, without
        ' power points. The result becomes airTarget.
        For loopAirs = 0 To data.UnitCounter
            If data.UnitObj(loopAirs).PreDef = -1 And data.UnitObj(loopAirs).Historical > -1 Then
                If data.UnitObj(loopAirs).Regime > -1 Then
                    If data.RegimeObj(data.Turn).RegimeRel(data.UnitObj(loopAirs).Regime) = 0 Then
                        For k1 = 0 To data.UnitObj(loopAirs).SFCount
                            slot = data.UnitObj(loopAirs).SFList(k1)
                            j1 = data.SFObj(slot).Type
                            If data.SFTypeObj(j1).Theater = 2 Then
                                x1 = data.UnitObj(loopAirs).X
                                y1 = data.UnitObj(loopAirs).Y
                                losmod = aiDifficulty * -2 + rnd1.Next(0, 100) - 50
                                If data.MapObj(0).HexObj(x1, y1).ReconPts(data.Turn) > losmod Then
                                    ' Each subformation that passes its own detection roll adds
                                    ' one to qty and its strength to the base hex. Several units
                                    ' on one hex add together.
                                    airdef = CInt(data.SFTypeObj(j1).TempAvgCombatMatrixAtt * 10 * 1 * data.SFObj(slot).Qty * data.SFObj(slot).Rdn / 100)
                                    qty += 1
                                    airmatrix.Value(x1, y1) += airdef
                                End If
                            End If
                        Next k1
                    End If
                End If
            End If
        Next loopAirs

        ai.AddLog("Enemy Airbase # of subformations (individuals) = " & qty.ToString)
        airTarget = airmatrix

        ' The log is written under the sub_name label only when the method reaches its end.
        ai.WriteLog(sub_name)

    End Sub


End Class
