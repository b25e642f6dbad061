' Works out a war-or-peace stance toward every other regime and stores it as per-pair keys in
' slotRegRegKeys. The single method first gathers its inputs into local and class-level arrays:
' navy and island factors, zone resource rankings, distance from the capital, which regimes count
' as enemies, per-SHQ friendly and enemy military and economic values, and a strength factor per
' regime. It then runs a 100-step random search over plans that mark each regime as war (2), peace
' (1) or neither (0), scoring each plan per SHQ by prize against force and keeping the best.
' Finally it trims wars on type-2 regimes and turns the chosen plan into clamped aiIntention,
' aiPrevIntentionChanger and relation values, logging each stage.
Partial Public Class Shadow_Strategic_AI

    ''' <summary>
    ''' Reads class state set elsewhere (ShqList, combatMatrixDef, aiHawk, aiFear, aiLoyal, iWar,
    ''' iTarget, iMap, iNeighbours, iNotUsingNavy) and rebuilds class arrays such as
    ''' friendlyMilitaryValue and enemyMilitaryValueWeAtt with ReDim, so each call starts from zero.
    ''' The stages must run in the order written: the scoring loop reads every array filled above
    ''' it, and the execution stage reads bestPlan together with canAttack, targetLeader and
    ''' minorTarget. It writes back aiIntention, aiPrevIntentionChanger and lastLookForPeace, and
    ''' between two AI regimes also relation.
    ''' </summary>
    Public Sub SetStrategicAnalysis()
        '*****************************************************************************************
        '*** this sub should set the diplomat objective for this ai. ***
        '*******************************************************************************
        Dim zoneId As Integer
        Dim workValue As Integer
        Dim friendlySum As Integer
        Dim ratio As Integer
        Dim newIntention As Integer
        Dim locationId As Integer
        Dim zoneOwnerId As Integer
        Dim regNr As Integer
        Dim enemyMilitaryAtWar As Integer
        Dim secondValue As Integer
        Dim similarityMod As Integer
        Dim profileFlag As Integer
        Dim profileValue As Integer
        Dim zoneOwner2 As Integer
        Dim capitalId As Integer
        Dim bestScore As Integer
        Dim majorWarsActive As Integer
        Dim minorWarsActive As Integer
        Dim gangUpValue As Integer
        Dim ApproachFocus As Integer
        Dim k As Integer
        Dim idx As Integer
        Dim idx2 As Integer
        Dim mapWidth As Integer
        Dim mapHeight As Integer
        Dim x As Integer
        Dim y As Integer
        Dim locNr As Integer
        Dim stepNr As Integer
        Dim listIdx As Integer
        Dim maxSteps As Integer
        Dim majorWarWish As Integer
        Dim minorWarWish As Integer
        Dim minorTarget As Integer
        Dim minorTargetScore As Integer
        Dim power As Integer
        Dim modPower As Integer
        Dim score As Integer
        Dim tmp1 As Integer
        Dim tmp2 As Integer
        Dim tmp3 As Integer
        Dim tmp4 As Integer
        Dim tmp5 As Integer
        Dim tmp6 As Integer
        Dim tmp7 As Integer
        Dim tmp8 As Integer
        Dim aiHatredValue As Integer
        Dim leaderRegime As Integer
        Dim leaderScore As Integer
        Dim secondScore As Integer
        Dim totalFriendlyMilitary As Integer
        Dim ownVicScore As Integer
        Dim hqX As Integer
        Dim hqY As Integer
        Dim unitNr As Integer
        Dim dipClear As Integer
        Dim regType As Integer
        Dim normalUnits As Integer
        Dim warBorderHexes As Integer
        Dim nbIdx As Integer
        Dim nbIdx2 As Integer
        Dim unitIdx As Integer
        Dim unitIdx2 As Integer
        Dim regType2 As Integer
        Dim vicScore2 As Integer
        Dim regType3 As Integer
        Dim otherVicScore As Integer
        Dim modAiLoyal As Integer
        Dim allScore As Integer
        Dim changes As Integer
        Dim totalAIintention As Integer
        Dim totalEnemyWeAtt As Integer
        Dim totalEnemyWeDef As Integer
        Dim friendlyPrize As Integer
        Dim enemyPrize As Integer
        Dim emptyZoneCount As Integer
        Dim planNr As Integer
        Dim regType4 As Integer
        Dim population As Integer
        Dim randomShift As Integer
        Dim vicDiff As Integer
        Dim ownScore As Integer
        Dim otherScore As Integer
        Dim forcePresent As Integer
        Dim modScore As Integer
        Dim regType5 As Integer
        Dim regType6 As Integer
        Dim maxMinorWars As Integer
        Dim regType7 As Integer
        Dim regType8 As Integer
        Dim relation As Integer
        Dim factionId As Integer
        Dim factionValue As Integer
        Dim factionMod As Integer
        Dim forceMod As Single
        Dim forceRatio As Single
        Dim maxCombatMod As Single
        Dim moddy As Single
        Dim modValue As Single
        Dim forceRatioMod As Single
        Dim atWarWithMinor As Boolean
        Dim navyEnabled As Boolean = False
        Dim foundNew As Boolean
        Dim mayAttack As Boolean
        Dim treatAsEnemy As Boolean
        Dim include As Boolean
        Dim hasCity As Boolean
        Dim isWar As Boolean
        Dim wantPeace As Boolean
        Dim wantWar As Boolean
        Dim isWar2 As Boolean
        Dim wantPeace2 As Boolean
        Dim wantWar2 As Boolean
        Dim atWar As Boolean
        Dim desirePeace As Boolean
        Dim desireWar As Boolean
        Dim distCapital() As Integer
        Dim foodNeed() As Integer
        Dim metalNeed() As Integer
        Dim oilNeed() As Integer
        Dim waterNeed() As Integer
        Dim rareNeed() As Integer
        Dim radioNeed() As Integer
        Dim aiLoyalChange() As Integer
        Dim prevChanger() As Integer
        Dim regimePower() As Integer
        Dim regimeStrengthMod() As Single
        Dim regimeStrengthBase() As Single
        Dim navyTargetMod() As Single
        Dim islandForceMod() As Single
        Dim modArray() As Single
        Dim targetLeader() As Boolean
        Dim islandForceSet() As Boolean
        Dim canAttack() As Boolean
        Dim isEnemy() As Boolean
        Dim bestPlan As SimpleList
        Dim emptyZoneList As SimpleList
        Dim testPlan As SimpleList
        Dim foodRanking As SimpleList
        Dim metalRanking As SimpleList
        Dim oilRanking As SimpleList
        Dim rareRanking As SimpleList
        Dim radioRanking As SimpleList
        Dim waterRanking As SimpleList
        Dim popRanking As SimpleList
        Dim closePopRanking As SimpleList
        Dim foundZones As SimpleList
        Dim shqZoneList As SimpleList
        Dim minorWarList As SimpleList
        Dim capitalDistance As AIMatrix
        Dim DC2AIObj As AIMatrix
        Dim zoneMatrix As AIMatrix
        Dim coord As Coordinate
        Dim neighbourCoord As Coordinate
        Dim regimePrefix As String
        Dim profileKey As String
        Dim shqKeyPrefix As String
        Dim keyName As String
        Dim zoneName As String
        Dim logText As String
        Dim seededRandom As Random
        Dim profileList As SimpleStringList
        '*************************************************************************************
        '************************************************************************get parameters

        regimePrefix = "8005_SetStrategicAnalysis"

        ' DC2AIObj gets 1 on hexes owned by the regime whose turn it is and 0 everywhere else, and
        ' ExpandAndAddValueForAnyRegime is then run from that seed. The result is read only in the
        ' enemy-strength pass. There a hex must be above 0 to count at all, and higher values step
        ' enemy power down at 10, 15, 20, 30, 50 and 70.
        DC2AIObj = New AIMatrix(DrawMod.TGame.DC2AIObj)

        ' Val turns text without a leading number into 0, so an absent setting gives ApproachFocus
        ' 0. The code below compares it only with 0, 10, 20 and 30. Each higher band adds more
        ' gang-up weight, more loyalty decay over the rounds and less early inflation of type-1
        ' enemies.
        ApproachFocus = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2))) 'how agressive is the approach

        ' Each ranking is fetched once and then read per zone with FindWeight. The scoring loop
        ' divides each weight by 100, so a weight of 100 leaves a need-based factor unchanged and
        ' a weight of 50 halves it.
        foodRanking = GetZoneFoodRankingList()
        metalRanking = GetZoneMineRankingList(2, True)
        oilRanking = GetZoneMineRankingList(1, False)
        rareRanking = GetZoneMineRankingList(3, False)
        radioRanking = GetZoneMineRankingList(4, False)
        waterRanking = GetZoneMineRankingList(5, False)
        popRanking = GetZonePopRankingList(0)
        closePopRanking = GetZonePopRankingList(3)
        ' Column 12 of this regime's row holds the capital location id. When it is 0 or below, or
        ' the location is not found, distCapital stays all zeros from the ReDim below. Every
        ' regime then lands in the closest distance band and takes the largest prize bonus.
        capitalId = CInt(Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 12)))
        ReDim distCapital(data.RegimeCounter)
        ReDim isEnemy(data.RegimeCounter)
        ' islandForceMod and islandForceSet are indexed by hex owner rather than by list position,
        ' so they get ten spare slots. A value of 0 in islandForceMod means no island ratio was
        ' found for that regime.
        ReDim islandForceMod(data.RegimeCounter + 10)
        ReDim islandForceSet(data.RegimeCounter + 10)
        ai.ClearLog()

        ' MapWidth and MapHeight are used as last indices, not as counts, so these loops include
        ' them; every map scan in this method follows the same rule.
        For x = 0 To data.MapObj(0).MapWidth
            For y = 0 To data.MapObj(0).MapHeight
                tmp1 = data.MapObj(0).HexObj(x, y).Regime
                If tmp1 = data.Turn Then
                    DC2AIObj.Value(x, y) = 1
                Else
                    DC2AIObj.Value(x, y) = 0
                End If
            Next
        Next
        DC2AIObj.ExpandAndAddValueForAnyRegime(199, False, 9999, False)

        ' navyTargetMod starts neutral at 1 for every regime. Above 1 it later divides that
        ' regime's estimated strength, which makes war on it look cheaper. Below 1 it both
        ' inflates that strength and cuts the prize.
        ReDim navyTargetMod(data.RegimeCounter)
        For idx = 0 To DrawMod.TGame.Data.RegimeCounter
            navyTargetMod(idx) = 1
        Next

        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() Then
            navyEnabled = True
            ' Every positive id in iWar multiplies that regime's factor by 16. A regime listed
            ' twice gets 16 × 16 = 256, because the multiplications compound.
            If Not IsNothing(iWar) Then
                For idx = 0 To iWar.Counter
                    If iWar.Id(idx) > 0 Then
                        tmp1 = DrawMod.TGame.HandyFunctionsObj.GetRegimeByID(iWar.Id(idx))
                        If tmp1 > -1 Then
                            navyTargetMod(tmp1) *= 16
                        End If
                    End If
                Next
            End If
            If Not IsNothing(iTarget) Then
                ' Only the first three iTarget entries matter, and the boost goes to the regime
                ' that owns each entry's hex. With one entry (Counter 0) that owner gets ×3. With
                ' two or more, entry 0's owner gets ×12, entry 1's owner ×3 and entry 2's owner
                ' ×1.5. A regime that owns several target hexes collects every boost, e.g. 12 × 3
                ' = 36.
                For idx = 0 To Math.Min(2, iTarget.Counter)
                    coord = iMap.FindValue(iTarget.Id(idx))
                    If coord.onmap Then
                        tmp1 = data.MapObj(0).HexObj(coord.x, coord.y).Regime
                        If tmp1 > -1 Then
                            If idx = 2 Then
                                navyTargetMod(tmp1) = 1.5F * navyTargetMod(tmp1)
                            End If
                            If idx = 1 Or iTarget.Counter = 0 Then
                                navyTargetMod(tmp1) *= 3
                            End If
                            If idx = 0 And iTarget.Counter > 0 Then
                                navyTargetMod(tmp1) *= 12
                            End If
                        End If
                    End If
                Next
            End If
            ' For each foreign owner with index 2 or more, only the first hex met in x-then-y
            ' order that lies on an iMap island sets islandForceMod; islandForceSet blocks every
            ' later hex of that owner. Owner 1 is fixed at 1, and owner 0 is skipped.
            For x = 0 To data.MapObj(0).MapWidth
                For y = 0 To data.MapObj(0).MapHeight
                    tmp1 = data.MapObj(0).HexObj(x, y).Regime
                    If tmp1 <> data.Turn Then
                        If tmp1 >= 2 Then
                            If Not islandForceSet(tmp1) And iMap.Value(x, y) > 0 Then
                                tmp2 = iMap.Value(x, y)
                                ' Max(1, …) keeps an island without enemy troops from dividing by
                                ' zero. Example: 30 friendly against 10 enemy gives ratio 3, which
                                ' falls in the ≥ 3 band and yields forceMod 3. A ratio of 0.33 or
                                ' below keeps the starting value of 1.
                                forceRatio = CSng(islandFriendlyTroops(tmp2) / Math.Max(1, islandEnemyTroops(tmp2)))
                                forceMod = 1
                                If forceRatio >= 10 Then
                                    forceMod = 7
                                ElseIf forceRatio >= 6 Then
                                    forceMod = 5
                                ElseIf forceRatio >= 4 Then
                                    forceMod = 3.5F
                                ElseIf forceRatio >= 3 Then
                                    forceMod = 3
                                ElseIf forceRatio >= 2.5 Then
                                    forceMod = 2.25F
                                ElseIf forceRatio >= 1.8 Then
                                    forceMod = 1.5F
                                ElseIf forceRatio >= 1 Then
                                    forceMod = 1.1F
                                ElseIf forceRatio > 0.33 Then
                                    forceMod = 1.05F
                                End If
                                ' islandForceMod starts at 0, so the "< 1" test lets the first
                                ' value through. islandForceSet is raised right after, so no
                                ' second value for the same owner reaches this line.
                                If forceMod < islandForceMod(tmp1) Or islandForceMod(tmp1) < 1 Then
                                    islandForceMod(tmp1) = forceMod
                                End If
                                islandForceSet(tmp1) = True
                            End If
                        ElseIf tmp1 > 0 Then
                            islandForceMod(tmp1) = 1
                            islandForceSet(tmp1) = True
                        End If
                    End If
                Next
            Next
            ' When targets exist, a regime that got no war or target boost and has no island
            ' advantage falls to 0.2. Later this multiplies its effective strength by 5 and cuts
            ' its prize to a fifth.
            If Not IsNothing(iTarget) Then
                For idx = 2 To data.RegimeCounter
                    If navyTargetMod(idx) <= 1 And islandForceMod(idx) <= 1 Then
                        navyTargetMod(idx) = navyTargetMod(idx) / 5
                    End If
                Next
            End If
            ai.AddLog("")
            ai.AddLog("Navy modifiers for other regimes (higher >1 is more likely to declare war)")
            ai.AddLog("")
            ' The log shows the factors before they are folded together. Afterwards each island
            ' factor of at least 1 is multiplied in. Example: an iWar regime (16) with island
            ' factor 3 ends at 48, so its strength estimates are divided by 48.
            For idx = 0 To data.RegimeCounter
                ai.AddLog("#" & data.RegimeObj(idx).id.ToString() & " " & data.RegimeObj(idx).Name & " NavyTargetMod = " & navyTargetMod(idx).ToString() & ", IslandForceMod = " & islandForceMod(idx).ToString())
                If islandForceMod(idx) >= 1 Then
                    navyTargetMod(idx) = navyTargetMod(idx) * islandForceMod(idx)
                End If
            Next
        End If

        ai.AddLog("")
        ai.AddLog("Zone Rankings on Resources & Other Analysis")
        ai.AddLog("")
        ' Log only: prints each zone's weight in all eight rankings, so the later resource
        ' multipliers can be traced by hand.
        For idx = 0 To data.StringListObj(slotZones).Length
            zoneId = CInt(Val(data.StringListObj(slotZones).Data(idx, 0)))
            zoneName = data.StringListObj(slotZones).Data(idx, 7)
            tmp1 = foodRanking.FindWeight(zoneId, -1, -1, -1, -1, -1)
            tmp2 = metalRanking.FindWeight(zoneId, -1, -1, -1, -1, -1)
            tmp3 = oilRanking.FindWeight(zoneId, -1, -1, -1, -1, -1)
            tmp4 = waterRanking.FindWeight(zoneId, -1, -1, -1, -1, -1)
            tmp5 = popRanking.FindWeight(zoneId, -1, -1, -1, -1, -1)
            tmp6 = closePopRanking.FindWeight(zoneId, -1, -1, -1, -1, -1)
            tmp7 = rareRanking.FindWeight(zoneId, -1, -1, -1, -1, -1)
            tmp8 = radioRanking.FindWeight(zoneId, -1, -1, -1, -1, -1)
            ai.AddLog(zoneName & " ............... Food: " & tmp1.ToString() & ", Metal: " & tmp2.ToString() & ", Oil: " & tmp3.ToString() & ", Water: " & tmp4.ToString() & ", Pop: " & tmp5.ToString() & ", Close Pop: " & tmp6.ToString() & ", Rare: " & tmp7.ToString() & ", Radioactive: " & tmp8.ToString())
        Next

        ai.AddLog("")
        ai.AddLog("Distance from Capital")
        ai.AddLog("")
        ' Builds a distance grid from the capital hex, seeded with 1 at that hex. Without the
        ' navy, the second argument to ExpandAndAddValueForAnyRegime is True; with it, the
        ' argument is False. Each regime's distance is then the smallest grid value on any hex it
        ' owns.
        capitalDistance = New AIMatrix(ai)
        capitalDistance.SetAllValuesTo(0)
        If capitalId > 0 Then
            locNr = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(capitalId)
            If locNr > -1 Then
                capitalDistance.Value(data.LocObj(locNr).X, data.LocObj(locNr).Y) = 1
                If navyEnabled Then
                    capitalDistance.ExpandAndAddValueForAnyRegime(999, False, 9999, False)
                Else
                    capitalDistance.ExpandAndAddValueForAnyRegime(999, True, 9999, False)
                End If
                ' A regime that owns no hex keeps 9999. That falls outside every distance band (≤
                ' 2, ≤ 4, ≤ 8), so it gets no prize bonus.
                For idx = 0 To data.RegimeCounter
                    distCapital(idx) = 9999
                Next
                For x = 0 To data.MapObj(0).MapWidth
                    For y = 0 To data.MapObj(0).MapHeight
                        tmp1 = data.MapObj(0).HexObj(x, y).Regime
                        ' AndAlso keeps distCapital from being indexed with an owner of 0 or
                        ' below.
                        If tmp1 > 0 AndAlso distCapital(tmp1) > capitalDistance.Value(x, y) Then
                            distCapital(tmp1) = capitalDistance.Value(x, y)
                        End If
                    Next
                Next
            End If
        End If

        ' isEnemy is true only for regimes at war with the turn regime (RegimeRel 0). A regime
        ' whose column 1 type is 2 counts only if its dipClear key is above 0; any other type at
        ' war always counts. Index 0 is never set and stays False.
        For idx = 1 To data.RegimeCounter
            ai.AddLog(data.RegimeObj(idx).Name & ".... dist=" & distCapital(idx).ToString())
            If data.RegimeObj(data.Turn).RegimeRel(idx) = 0 Then
                dipClear = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(idx).id, 2, "dipClear", 3)))
                regType = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(idx).id, 1)))
                If regType = 2 Then
                    If dipClear > 0 Then
                        isEnemy(idx) = True
                    Else
                        isEnemy(idx) = False
                    End If
                Else
                    isEnemy(idx) = True
                End If
            Else
                isEnemy(idx) = False
            End If
        Next
        ' The resource and distance log is written under its own name and then cleared. The rest
        ' of the run goes into the log written at the end under regimePrefix.
        ai.WriteLog(regimePrefix & "_ZoneResources_AndOthers")
        ai.ClearLog()
        ai.AddLog(regimePrefix)

        ' These are class fields. ReDim without Preserve allocates fresh zero-filled arrays, which
        ' is why every per-SHQ total below can simply add with +=.
        ReDim friendlyEconomicValue(ShqList.Counter)
        ReDim friendlyMilitaryValue(ShqList.Counter)
        ReDim friendlyMilitaryValueUnMod(ShqList.Counter)
        ReDim enemyTotalValueWeAtt(ShqList.Counter)
        ReDim enemyTotalValueWeDef(ShqList.Counter)
        ReDim enemyEconomicValue(ShqList.Counter, data.RegimeCounter)
        ReDim enemyMilitaryValueWeAtt(ShqList.Counter, data.RegimeCounter)
        ReDim enemyMilitaryValueWeDef(ShqList.Counter, data.RegimeCounter)
        ReDim shqEmptyZones(ShqList.Counter)
        ReDim friendlyAir(ShqList.Counter)
        ReDim enemyAir(ShqList.Counter, data.RegimeCounter)
        ReDim enemyHexes(data.RegimeCounter)
        ReDim enemyAllEco(data.RegimeCounter)

        ' zoneMatrix maps each hex to the zone id stored in the "Zones" library variable of
        ' "SE_Data". Later checks treat 0 as "no zone".
        zoneMatrix = New AIMatrix(ai)
        mapWidth = data.MapObj(0).MapWidth
        mapHeight = data.MapObj(0).MapHeight
        tmp2 = data.FindLibVar("Zones", "SE_Data")
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                zoneMatrix.Value(x, y) = data.MapObj(0).HexObj(x, y).GetHexLibVarValue(tmp2)
            Next
        Next

        ' foundZones and emptyZoneList are created once, outside the per-SHQ loop, so a zone
        ' claimed while handling one SHQ is not counted again for a later one. regimeZoneList is
        ' also sized once and never cleared between SHQs, so later SHQs also sum the zones
        ' gathered for earlier ones.
        foundZones = New SimpleList()
        emptyZoneList = New SimpleList()
        ReDim foodNeed(ShqList.Counter)
        ReDim waterNeed(ShqList.Counter)
        ReDim metalNeed(ShqList.Counter)
        ReDim oilNeed(ShqList.Counter)
        ReDim rareNeed(ShqList.Counter)
        ReDim radioNeed(ShqList.Counter)
        ReDim regimeZoneList(data.RegimeCounter)
        ReDim regimeStrengthMod(data.RegimeCounter)
        ReDim regimeStrengthBase(data.RegimeCounter)
        ' Regimes 0 and 1 keep a strength factor of 1 and are never rated. Their base value stays
        ' 0.
        regimeStrengthMod(0) = 1
        regimeStrengthMod(1) = 1
        ReDim regimePower(data.RegimeCounter)
        For idx = 2 To data.RegimeCounter
            regimeStrengthMod(idx) = 1
            regimeStrengthBase(idx) = 1
        Next
        ' Sums the absolute power points of units belonging to regimes 2 and up whose PreDef is
        ' -1. These totals feed both strength passes.
        For idx = 0 To data.UnitCounter
            If data.UnitObj(idx).Regime > 1 AndAlso data.UnitObj(idx).PreDef = -1 Then
                regimePower(data.UnitObj(idx).Regime) += ai.game.HandyFunctionsObj.GetPowerPtsAbsolute(idx, False, True)
            End If
        Next
        ' First pass: each regime's power is set against 1 plus the summed power of every regime
        ' it is at war with, leaving out the turn regime and itself. A ratio of 1 or less is
        ' multiplied by 0.6. A ratio above 1 is replaced by a band value from 0.6 to 1. Example:
        ' power 300 against enemies of 100 gives ratio 3; 300 is not above 300 but is above 200,
        ' so the factor is 0.74. Against enemies of 600 it gives 0.5 × 0.6 = 0.3.
        For idx = 2 To data.RegimeCounter
            tmp1 = 1
            For idx2 = 2 To data.RegimeCounter
                If idx <> idx2 Then
                    If idx2 <> data.Turn Then
                        If data.RegimeObj(idx).RegimeRel(idx2) = 0 Then
                            tmp1 += regimePower(idx2)
                        End If
                    End If
                End If
            Next
            ' A regime with no power keeps factor 1 and base 1.
            If regimePower(idx) > 0 Then
                regimeStrengthMod(idx) = CSng(regimePower(idx) / tmp1)
                If regimeStrengthMod(idx) > 1 Then
                    If regimePower(idx) > tmp1 * 5 Then
                        regimeStrengthMod(idx) = 1
                    ElseIf regimePower(idx) > tmp1 * 4 Then
                        regimeStrengthMod(idx) = 0.9F
                    ElseIf regimePower(idx) > tmp1 * 3 Then
                        regimeStrengthMod(idx) = 0.82F
                    ElseIf regimePower(idx) > tmp1 * 2 Then
                        regimeStrengthMod(idx) = 0.74F
                    ElseIf regimePower(idx) > tmp1 * 1.5 Then
                        regimeStrengthMod(idx) = 0.66F
                    Else
                        regimeStrengthMod(idx) = 0.6F
                    End If
                Else
                    regimeStrengthMod(idx) = regimeStrengthMod(idx) * 0.6F
                End If
                regimeStrengthBase(idx) = regimeStrengthMod(idx)
            End If
        Next
        ' The second pass repeats the bands, but weights each enemy's power by that enemy's
        ' first-pass base. An enemy that is itself held back by other wars therefore counts for
        ' less. This factor later scales enemy unit power in the attack estimate.
        For idx = 2 To data.RegimeCounter
            tmp1 = 1
            For idx2 = 2 To data.RegimeCounter
                If idx <> idx2 Then
                    If idx2 <> data.Turn Then
                        If data.RegimeObj(idx).RegimeRel(idx2) = 0 Then
                            tmp1 += CInt(regimePower(idx2) * regimeStrengthBase(idx2))
                        End If
                    End If
                End If
            Next
            If regimePower(idx) > 0 Then
                regimeStrengthMod(idx) = CSng(regimePower(idx) / tmp1)
                If regimeStrengthMod(idx) > 1 Then
                    If regimePower(idx) > tmp1 * 5 Then
                        regimeStrengthMod(idx) = 1
                    ElseIf regimePower(idx) > tmp1 * 4 Then
                        regimeStrengthMod(idx) = 0.9F
                    ElseIf regimePower(idx) > tmp1 * 3 Then
                        regimeStrengthMod(idx) = 0.82F
                    ElseIf regimePower(idx) > tmp1 * 2 Then
                        regimeStrengthMod(idx) = 0.74F
                    ElseIf regimePower(idx) > tmp1 * 1.5 Then
                        regimeStrengthMod(idx) = 0.66F
                    Else
                        regimeStrengthMod(idx) = 0.6F
                    End If
                Else
                    regimeStrengthMod(idx) = regimeStrengthMod(idx) * 0.6F
                End If
                If regimeStrengthMod(idx) > 1 Then
                    regimeStrengthMod(idx) = 1
                End If
            End If
        Next

        ' Per SHQ: shqHisId, shqHisNr, shqUnitNr and shqName are class fields, set here and
        ' overwritten on each pass. Needs come from regime keys named "aiShq<id>_food" and so on.
        ' A missing key gives 0, which switches that resource off during scoring.
        For idx = 0 To ShqList.Counter
            shqHisId = ShqList.Id(idx)
            shqHisNr = ai.game.HandyFunctionsObj.GetHistoricalUnitByID(shqHisId)
            shqUnitNr = ai.game.HandyFunctionsObj.GetUnitByHistorical(shqHisNr)
            shqName = data.HistoricalUnitObj(shqHisNr).Name
            shqKeyPrefix = "aiShq" & shqHisId.ToString() & "_"
            keyName = shqKeyPrefix & "food"
            tmp1 = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, keyName, 2)))
            foodNeed(idx) = tmp1
            keyName = shqKeyPrefix & "metal"
            tmp1 = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, keyName, 2)))
            metalNeed(idx) = tmp1
            keyName = shqKeyPrefix & "oil"
            tmp1 = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, keyName, 2)))
            oilNeed(idx) = tmp1
            keyName = shqKeyPrefix & "water"
            tmp1 = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, keyName, 2)))
            waterNeed(idx) = tmp1
            keyName = shqKeyPrefix & "rare"
            tmp1 = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, keyName, 2)))
            rareNeed(idx) = tmp1
            keyName = shqKeyPrefix & "radio"
            tmp1 = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, keyName, 2)))
            radioNeed(idx) = tmp1
            ai.AddLog("")
            ai.AddLog("SHQ: " & shqName)
            ai.AddLog("Food need = " & foodNeed(idx).ToString())
            ai.AddLog("Metal need = " & metalNeed(idx).ToString())
            ai.AddLog("Oil need = " & oilNeed(idx).ToString())
            ai.AddLog("Water need = " & waterNeed(idx).ToString())
            ai.AddLog("")

            ' Collects the zones this regime owns whose location's HQ is this SHQ's unit, and sums
            ' their economic value as pop/2 + worker. CInt rounds halves to even, so pop 5 adds 2
            ' and pop 7 adds 4.
            shqZoneList = New SimpleList()
            For idx2 = 0 To data.StringListObj(slotZones).Length
                zoneId = CInt(Val(data.StringListObj(slotZones).Data(idx2, 0)))
                locationId = CInt(Val(data.StringListObj(slotZones).Data(idx2, 6)))
                zoneName = data.StringListObj(slotZones).Data(idx2, 6)
                zoneOwnerId = CInt(Val(data.StringListObj(slotZones).Data(idx2, 8)))
                If zoneOwnerId = RegimeId Then
                    If locationId > 0 Then
                        locNr = ai.game.HandyFunctionsObj.GetLocationByID(locationId)
                        If locNr > -1 AndAlso data.LocObj(locNr).HQ = shqUnitNr Then
                            hqX = data.LocObj(locNr).X
                            hqY = data.LocObj(locNr).Y
                            shqZoneList.Add(zoneId, 1, 0, 0, 0, 0, 0, True, False)
                            tmp1 = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "pop", 2)))
                            tmp1 = CInt(tmp1 / 2)
                            tmp1 += CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "worker", 2)))
                            friendlyEconomicValue(idx) += tmp1
                        End If
                    End If
                Else
                    ' Zones of any other known owner add 10 + pop/2 + worker to that owner's
                    ' enemyAllEco. This runs once per SHQ, so each zone is added once for every
                    ' SHQ.
                    tmp3 = ai.game.HandyFunctionsObj.GetRegimeByID(zoneOwnerId)
                    If tmp3 > -1 Then
                        tmp1 = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "pop", 2)))
                        tmp1 = CInt(tmp1 / 2)
                        tmp1 += CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "worker", 2)))
                        enemyAllEco(tmp3) += 10 + tmp1
                    End If
                End If
            Next

            warBorderHexes = 0
            normalUnits = 0
            ' Friendly strength per SHQ counts every unit stacked on a hex that lies in one of
            ' this SHQ's zones. Air units add their raw power to friendlyAir. Power is then scaled
            ' by readiness/100 and experience/30. Example: 200 power, readiness 80 and experience
            ' 45 give 160, then 240.
            For x = 0 To mapWidth
                For y = 0 To mapHeight
                    If data.MapObj(0).HexObj(x, y).UnitCounter > -1 AndAlso zoneMatrix.Value(x, y) > 0 AndAlso shqZoneList.FindNr(zoneMatrix.Value(x, y), -1, -1, -1, -1, -1) > -1 Then
                        For idx2 = 0 To data.MapObj(0).HexObj(x, y).UnitCounter
                            unitNr = data.MapObj(0).HexObj(x, y).UnitList(idx2)
                            power = DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, False)
                            If ai.game.HandyFunctionsObj.HasUnitAirSF(unitNr, False, False, False) Then
                                friendlyAir(idx) += power
                            End If
                            power = CInt(power * DrawMod.TGame.HandyFunctionsObj.GetAverageRdn(unitNr) / 100)
                            power = CInt(power * DrawMod.TGame.HandyFunctionsObj.GetAverageXp(unitNr) / 30)
                            friendlyMilitaryValueUnMod(idx) += power
                            ' In a hex worth more than 5 VP (on the map or in this regime's AIVP
                            ' grid), the first two units count only a fifth. In any other VP hex,
                            ' the first unit counts half. Only units outside these cases raise
                            ' normalUnits. Because of the idx2 < 2 test, the second unit in a hex
                            ' of VP 1–5 counts in full.
                            If idx2 < 2 And (data.MapObj(0).HexObj(x, y).VP > 5 Or data.RegimeObj(data.Turn).AIVP(0).Value(x, y) > 5) Then
                                power = CInt(power / 5)
                            ElseIf idx2 < 1 And (data.MapObj(0).HexObj(x, y).VP > 0 Or data.RegimeObj(data.Turn).AIVP(0).Value(x, y) > 0) Then
                                power = CInt(power / 2)
                            Else
                                normalUnits += 1
                            End If
                            ' maxCombatMod is the largest combatMatrixDef entry between the turn
                            ' regime and any regime from 1 upward, in either direction. It starts
                            ' at 0, so with an all-zero matrix friendlyMilitaryValue stays 0 while
                            ' friendlyMilitaryValueUnMod still grows.
                            maxCombatMod = 0
                            For k = 1 To data.RegimeCounter
                                If combatMatrixDef(k, data.Turn) > maxCombatMod Then
                                    maxCombatMod = combatMatrixDef(k, data.Turn)
                                End If
                                If combatMatrixDef(data.Turn, k) > maxCombatMod Then
                                    maxCombatMod = combatMatrixDef(data.Turn, k)
                                End If
                            Next
                            modPower = CInt(power * maxCombatMod)
                            friendlyMilitaryValue(idx) += modPower
                            ' The border check runs once per unit, so a hex holding three units
                            ' counts its neighbours three times. enemyHexes counts neighbours
                            ' owned by any other regime. warBorderHexes counts neighbours whose
                            ' owner is at war with the turn regime.
                            For k = 1 To 6
                                neighbourCoord = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, k)
                                If neighbourCoord.onmap Then
                                    tmp1 = DrawMod.TGame.Data.MapObj(0).HexObj(neighbourCoord.x, neighbourCoord.y).Regime
                                    If tmp1 > -1 Then
                                        If tmp1 <> data.Turn Then
                                            enemyHexes(tmp1) += 1
                                        End If
                                        If data.RegimeObj(data.Turn).RegimeRel(tmp1) = 0 Then
                                            warBorderHexes += 1
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
            Next

            ' Finds empty own zones next to this SHQ's zones. A neighbour pair matches in either
            ' column order. The neighbour counts if this regime owns it, it has no location (id
            ' below 1) and its column 1 equals 1. emptyZoneList stops a zone from counting twice.
            ' With the navy, iNeighbours links also count, without the column 1 test.
            For idx2 = 0 To shqZoneList.Counter
                tmp1 = shqZoneList.Id(idx2)
                For k = 0 To data.StringListObj(slotNeighbours).Length
                    tmp2 = CInt(Val(data.StringListObj(slotNeighbours).Data(k, 0)))
                    tmp3 = CInt(Val(data.StringListObj(slotNeighbours).Data(k, 1)))
                    tmp4 = -1
                    If tmp2 = tmp1 Then
                        tmp4 = tmp3
                    End If
                    If tmp3 = tmp1 Then
                        tmp4 = tmp2
                    End If
                    If tmp4 > -1 And emptyZoneList.FindNr(tmp4, -1, -1, -1, -1, -1) < 0 Then
                        locationId = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 6)))
                        zoneOwnerId = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 8)))
                        workValue = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 1)))
                        If zoneOwnerId = RegimeId And locationId < 1 And workValue = 1 Then
                            shqEmptyZones(idx) += 1
                            emptyZoneList.Add(tmp4, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                Next
                If navyEnabled Then
                    For k = 0 To iNeighbours.Counter
                        tmp2 = iNeighbours.Id(k)
                        tmp3 = iNeighbours.Data1(k)
                        tmp4 = -1
                        If tmp2 = tmp1 Then
                            tmp4 = tmp3
                        End If
                        If tmp3 = tmp1 Then
                            tmp4 = tmp2
                        End If
                        If tmp4 > -1 And emptyZoneList.FindNr(tmp4, -1, -1, -1, -1, -1) < 0 Then
                            locationId = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 6)))
                            zoneOwnerId = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 8)))
                            If zoneOwnerId = RegimeId And locationId < 1 Then
                                shqEmptyZones(idx) += 1
                                emptyZoneList.Add(tmp4, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                End If
            Next

            ' Border enemy zones: neighbours owned by another regime (owner above 0) with column 1
            ' equal to 1 seed that owner's regimeZoneList and the shared foundZones. Navy links
            ' add neighbours without the column 1 test.
            For idx2 = 0 To shqZoneList.Counter
                tmp1 = shqZoneList.Id(idx2)
                For k = 0 To data.StringListObj(slotNeighbours).Length
                    tmp2 = CInt(Val(data.StringListObj(slotNeighbours).Data(k, 0)))
                    tmp3 = CInt(Val(data.StringListObj(slotNeighbours).Data(k, 1)))
                    tmp4 = -1
                    If tmp2 = tmp1 Then
                        tmp4 = tmp3
                    End If
                    If tmp3 = tmp1 Then
                        tmp4 = tmp2
                    End If
                    If tmp4 > -1 Then
                        zoneOwnerId = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 8)))
                        workValue = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 1)))
                        If Not zoneOwnerId = RegimeId And zoneOwnerId > 0 And workValue = 1 Then
                            regNr = DrawMod.TGame.HandyFunctionsObj.GetRegimeByID(zoneOwnerId)
                            If regNr > -1 Then
                                If IsNothing(regimeZoneList(regNr)) Then
                                    regimeZoneList(regNr) = New SimpleList()
                                End If
                                regimeZoneList(regNr).Add(tmp4, 1, 0, 0, 0, 0, 0, True, False)
                                foundZones.Add(tmp4, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next
                If navyEnabled Then
                    For k = 0 To iNeighbours.Counter
                        tmp2 = iNeighbours.Id(k)
                        tmp3 = iNeighbours.Data1(k)
                        tmp4 = -1
                        If tmp2 = tmp1 Then
                            tmp4 = tmp3
                        End If
                        If tmp3 = tmp1 Then
                            tmp4 = tmp2
                        End If
                        If tmp4 > -1 Then
                            zoneOwnerId = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 8)))
                            If Not zoneOwnerId = RegimeId And zoneOwnerId > 0 Then
                                regNr = DrawMod.TGame.HandyFunctionsObj.GetRegimeByID(zoneOwnerId)
                                If regNr > -1 Then
                                    If IsNothing(regimeZoneList(regNr)) Then
                                        regimeZoneList(regNr) = New SimpleList()
                                    End If
                                    regimeZoneList(regNr).Add(tmp4, 1, 0, 0, 0, 0, 0, True, False)
                                    foundZones.Add(tmp4, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' Flood fill per owner: grows each seeded list through neighbour links into further
            ' zones of the same owner, until a full pass adds nothing. A For loop reads its upper
            ' bound once, so zones added during a pass are walked on the next While pass. Zones
            ' already in foundZones are skipped, which ends the loop and keeps a zone from joining
            ' twice.
            For idx2 = 0 To data.RegimeCounter
                If Not IsNothing(regimeZoneList(idx2)) Then
                    foundNew = True
                    zoneOwnerId = data.RegimeObj(idx2).id
                    While foundNew
                        foundNew = False
                        For k = 0 To regimeZoneList(idx2).Counter
                            tmp1 = regimeZoneList(idx2).Id(k)
                            For nbIdx = 0 To data.StringListObj(slotNeighbours).Length
                                tmp2 = CInt(Val(data.StringListObj(slotNeighbours).Data(nbIdx, 0)))
                                tmp3 = CInt(Val(data.StringListObj(slotNeighbours).Data(nbIdx, 1)))
                                tmp4 = -1
                                If tmp2 = tmp1 Then
                                    tmp4 = tmp3
                                End If
                                If tmp3 = tmp1 Then
                                    tmp4 = tmp2
                                End If
                                If tmp4 > -1 And foundZones.FindNr(tmp4, -1, -1, -1, -1, -1) = -1 Then
                                    zoneOwner2 = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 8)))
                                    secondValue = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 1)))
                                    If zoneOwnerId = zoneOwner2 And secondValue = 1 AndAlso regimeZoneList(idx2).FindNr(tmp4, -1, -1, -1, -1, -1) = -1 Then
                                        foundNew = True
                                        regimeZoneList(idx2).AddWeight(tmp4, 1, 0, 0, 0, 0, 0, True, False, False)
                                        foundZones.Add(tmp4, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            Next
                            If navyEnabled Then
                                For nbIdx2 = 0 To iNeighbours.Counter
                                    tmp2 = iNeighbours.Id(nbIdx2)
                                    tmp3 = iNeighbours.Data1(nbIdx2)
                                    tmp4 = -1
                                    If tmp2 = tmp1 Then
                                        tmp4 = tmp3
                                    End If
                                    If tmp3 = tmp1 Then
                                        tmp4 = tmp2
                                    End If
                                    If tmp4 > -1 And foundZones.FindNr(tmp4, -1, -1, -1, -1, -1) = -1 Then
                                        zoneOwner2 = CInt(Val(data.StringListObj(slotZones).GetData(0, tmp4, 8)))
                                        If zoneOwnerId = zoneOwner2 AndAlso regimeZoneList(idx2).FindNr(tmp4, -1, -1, -1, -1, -1) = -1 Then
                                            foundNew = True
                                            regimeZoneList(idx2).AddWeight(tmp4, 1, 0, 0, 0, 0, 0, True, False, False)
                                            foundZones.Add(tmp4, 1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End While
                End If
            Next

            ' enemyAir sums the raw power of every air unit on the map by owning regime, the turn
            ' regime included. Units of non-AI regimes count at 0.66. The totals come out the same
            ' for each SHQ.
            For x = 0 To mapWidth
                For y = 0 To mapHeight
                    If data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                        For unitIdx = 0 To data.MapObj(0).HexObj(x, y).UnitCounter
                            unitNr = data.MapObj(0).HexObj(x, y).UnitList(unitIdx)
                            power = DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, False)
                            If ai.game.HandyFunctionsObj.HasUnitAirSF(unitNr, False, False, False) Then
                                If Not data.RegimeObj(data.UnitObj(unitNr).Regime).AI Then
                                    power = CInt(power * 0.66)
                                End If
                                enemyAir(idx, ai.game.Data.UnitObj(unitNr).Regime) += power
                            End If
                        Next
                    End If
                Next
            Next

            ' Enemy economy per reachable zone is 10 + pop, with no worker term, unlike the
            ' friendly sum. tmp2 holds the owner's column 1 type for the strength factors below.
            For idx2 = 0 To data.RegimeCounter
                If Not IsNothing(regimeZoneList(idx2)) Then
                    For k = 0 To regimeZoneList(idx2).Counter
                        zoneId = regimeZoneList(idx2).Id(k)
                        tmp1 = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "pop", 2)))
                        tmp2 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(idx2).id, 1)))
                        enemyEconomicValue(idx, idx2) += 10 + tmp1
                    Next
                    For x = 0 To mapWidth
                        For y = 0 To mapHeight
                            ' Only units on hexes inside the owner's reachable zones, with a
                            ' DC2AIObj value above 0, count toward its strength against this SHQ.
                            If data.MapObj(0).HexObj(x, y).UnitCounter > -1 AndAlso (zoneMatrix.Value(x, y) > 0 And DC2AIObj.Value(x, y) > 0) AndAlso regimeZoneList(idx2).FindNr(zoneMatrix.Value(x, y), -1, -1, -1, -1, -1) > -1 Then
                                For unitIdx2 = 0 To data.MapObj(0).HexObj(x, y).UnitCounter
                                    unitNr = data.MapObj(0).HexObj(x, y).UnitList(unitIdx2)
                                    power = DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, False)
                                    power = CInt(power * DrawMod.TGame.HandyFunctionsObj.GetAverageRdn(unitNr) / 100)
                                    power = CInt(power * DrawMod.TGame.HandyFunctionsObj.GetAverageXp(unitNr) / 30)
                                    ' Attack-side estimate: readiness- and experience-scaled power
                                    ' times combatMatrixDef(owner, turn regime). Types above 1 get
                                    ' ×0.4. When at war with few war-border hexes relative to this
                                    ' SHQ's normalUnits, the value is cut to 0.5, 0.65 or 0.85.
                                    ' Regime 1 gets ×0.25, and 0 where DC2AIObj is below 10.
                                    modPower = CInt(power * combatMatrixDef(idx2, data.Turn))
                                    If tmp2 > 1 Then
                                        modPower = CInt(modPower * 0.4)
                                    End If
                                    If data.RegimeObj(data.Turn).RegimeRel(idx2) = 0 Then
                                        If warBorderHexes < normalUnits / 5 Then
                                            modPower = CInt(modPower * 0.5)
                                        ElseIf warBorderHexes < normalUnits / 3 Then
                                            modPower = CInt(modPower * 0.65)
                                        ElseIf warBorderHexes < normalUnits Then
                                            modPower = CInt(modPower * 0.85)
                                        End If
                                    End If
                                    If idx2 = 1 Then
                                        modPower = CInt(modPower * 0.25)
                                    End If
                                    If idx2 = 1 And DC2AIObj.Value(x, y) < 10 Then
                                        modPower = 0
                                    End If
                                    ' These cuts stack: a hex above 70 keeps 0.8 × 0.7 × 0.6 × 0.5
                                    ' = 0.168 of the power. The result is then scaled by the
                                    ' second-pass strength factor of the unit's own regime.
                                    If DC2AIObj.Value(x, y) > 15 Then
                                        modPower = CInt(modPower * 0.8)
                                    End If
                                    If DC2AIObj.Value(x, y) > 30 Then
                                        modPower = CInt(modPower * 0.7)
                                    End If
                                    If DC2AIObj.Value(x, y) > 50 Then
                                        modPower = CInt(modPower * 0.6)
                                    End If
                                    If DC2AIObj.Value(x, y) > 70 Then
                                        modPower = CInt(modPower * 0.5)
                                    End If
                                    modPower = CInt(modPower * regimeStrengthMod(data.UnitObj(unitNr).Regime))
                                    enemyMilitaryValueWeAtt(idx, idx2) += modPower
                                    enemyTotalValueWeAtt(idx) += modPower
                                    ' Defence-side estimate: the same power times
                                    ' combatMatrixDef(turn regime, owner). Regime 1 gets ×0.15,
                                    ' cuts stack above 10, 20, 50 and 70, and types above 1 get
                                    ' ×0.5.
                                    modPower = CInt(power * combatMatrixDef(data.Turn, idx2))
                                    If idx2 = 1 Then
                                        modPower = CInt(modPower * 0.15)
                                    End If
                                    If idx2 = 1 And DC2AIObj.Value(x, y) < 10 Then
                                        modPower = 0
                                    End If
                                    If DC2AIObj.Value(x, y) > 10 Then
                                        modPower = CInt(modPower * 0.8)
                                    End If
                                    If DC2AIObj.Value(x, y) > 20 Then
                                        modPower = CInt(modPower * 0.7)
                                    End If
                                    If DC2AIObj.Value(x, y) > 50 Then
                                        modPower = CInt(modPower * 0.6)
                                    End If
                                    If DC2AIObj.Value(x, y) > 70 Then
                                        modPower = CInt(modPower * 0.5)
                                    End If
                                    If tmp2 > 1 Then
                                        modPower = CInt(modPower * 0.5)
                                    End If
                                    enemyMilitaryValueWeDef(idx, idx2) += modPower
                                    enemyTotalValueWeDef(idx) += modPower
                                Next
                            End If
                        Next
                    Next
                    ' An island factor above 1 multiplies the owner's economic value by twice that
                    ' factor, e.g. factor 3 gives ×6.
                    If islandForceMod(idx2) > 1 Then
                        enemyEconomicValue(idx, idx2) = CInt(enemyEconomicValue(idx, idx2) * 2 * islandForceMod(idx2))
                    End If
                End If
            Next
        Next

        ai.AddLog("")
        ' Victory scores are divided by 10 throughout, with CInt rounding halves to even, so the
        ' thresholds below are on that scale.
        ownVicScore = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, data.RegimeObj(data.Turn).id, 1, "victoryScore", 2)))
        ' Sized with 999 spare slots, because they are indexed by regime index up to
        ' RegimeCounter.
        ReDim canAttack(data.RegimeCounter + 999)
        ReDim targetLeader(data.RegimeCounter + 999)
        ReDim aiLoyalChange(data.RegimeCounter + 999)
        ownVicScore = CInt(ownVicScore / 10)
        ai.AddLog("AI Loyal Effects for " & data.RegimeObj(data.Turn).Name & " ... vicScore=" & ownVicScore.ToString() & " ... aifear = " & aiFear.ToString() & " .... baseAiLoyal = " & aiLoyal.ToString())
        leaderScore = 0
        leaderRegime = -1
        secondScore = 0
        gangUpValue = 0
        ' Finds the leading and second type-1 regimes (index 2 and up) by victory score, the turn
        ' regime included. A score that ties the leader only updates secondScore.
        For idx2 = 2 To data.RegimeCounter
            vicScore2 = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, data.RegimeObj(idx2).id, 1, "victoryScore", 2)))
            regType2 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(idx2).id, 1)))
            If regType2 = 1 Then
                If vicScore2 > leaderScore Then
                    leaderRegime = idx2
                    secondScore = leaderScore
                    leaderScore = vicScore2
                ElseIf vicScore2 > secondScore Then
                    secondScore = vicScore2
                End If
            End If
        Next
        leaderScore = CInt(leaderScore / 10)
        secondScore = CInt(secondScore / 10)
        ' Gang-up weight exists only when the leader is another regime. Example: leader 36 and
        ' second 18 (gap 18) give 29 from the table. Over 30 it becomes ×1.5 = 43.5, rounded to
        ' 44. ApproachFocus 0 and aiHawk 100 leave it unchanged. With our own score at 10, 36/3 =
        ' 12 > 10 divides it by 1.4 to 31, below 40, so the leader is not marked.
        If leaderRegime <> data.Turn AndAlso leaderRegime > -1 Then
            tmp1 = leaderScore - secondScore
            If leaderScore > 40 And tmp1 > 20 Then
                gangUpValue = 36
            ElseIf leaderScore > 34 And tmp1 > 20 Then
                gangUpValue = 33
            ElseIf leaderScore > 32 And tmp1 > 15 Then
                gangUpValue = 29
            ElseIf leaderScore > 28 And tmp1 > 15 Then
                gangUpValue = 25
            ElseIf leaderScore > 28 And tmp1 > 10 Then
                gangUpValue = 21
            ElseIf leaderScore > 24 And tmp1 > 10 Then
                gangUpValue = 18
            ElseIf leaderScore > 20 And tmp1 > 10 Then
                gangUpValue = 14
            ElseIf leaderScore > 20 And tmp1 > 5 Then
                gangUpValue = 10
            ElseIf leaderScore > 15 And tmp1 > 5 Then
                gangUpValue = 6
            End If
            If leaderScore > 50 Then
                gangUpValue = CInt(gangUpValue * 2.5)
            ElseIf leaderScore > 40 Then
                gangUpValue *= 2
            ElseIf leaderScore > 30 Then
                gangUpValue = CInt(gangUpValue * 1.5)
            ElseIf leaderScore > 20 Then
                gangUpValue = CInt(gangUpValue * 1.25)
            End If
            If ApproachFocus >= 30 Then
                gangUpValue *= 2
            ElseIf ApproachFocus >= 20 Then
                gangUpValue = CInt(gangUpValue * 1.66)
            ElseIf ApproachFocus >= 10 Then
                gangUpValue = CInt(gangUpValue * 1.33)
            End If
            ' aiHawk is clamped to 50–150 before use, so it can halve the weight or add half to
            ' it.
            gangUpValue = CInt(gangUpValue * Math.Min(150, Math.Max(50, aiHawk)) / 100)
            If Not DrawMod.TGame.Data.RegimeObj(leaderRegime).AI And ApproachFocus >= 30 Then
                gangUpValue *= 2
            ElseIf Not DrawMod.TGame.Data.RegimeObj(leaderRegime).AI And ApproachFocus >= 20 Then
                gangUpValue = CInt(gangUpValue * 1.66)
            ElseIf Not DrawMod.TGame.Data.RegimeObj(leaderRegime).AI And ApproachFocus >= 10 Then
                gangUpValue = CInt(gangUpValue * 1.33)
            End If
            ' A dipPact of 3, 2 or 1 with the leader divides the weight by 3, 1.5 or 1.1.
            tmp4 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, DrawMod.TGame.Data.RegimeObj(leaderRegime).id, 2, "dipPact", 3)))
            If tmp4 = 3 Then
                gangUpValue = CInt(gangUpValue / 3)
            End If
            If tmp4 = 2 Then
                gangUpValue = CInt(gangUpValue / 1.5)
            End If
            If tmp4 = 1 Then
                gangUpValue = CInt(gangUpValue / 1.1)
            End If
            ' The further our own score trails the leader's, the more the weight is divided: by 2
            ' when ours is below a fifth of it, down to 1.1 when ours is below a half.
            If leaderScore / 5 > ownVicScore Then
                gangUpValue = CInt(gangUpValue / 2)
            ElseIf leaderScore / 4 > ownVicScore Then
                gangUpValue = CInt(gangUpValue / 1.7)
            ElseIf leaderScore / 3 > ownVicScore Then
                gangUpValue = CInt(gangUpValue / 1.4)
            ElseIf leaderScore / 2 > ownVicScore Then
                gangUpValue = CInt(gangUpValue / 1.1)
            End If
            ' A weight of 40 or more marks the leader in targetLeader, which forces our intention
            ' toward it to 0 at the end.
            If gangUpValue >= 40 Then
                targetLeader(leaderRegime) = True
            End If
        End If

        ' canAttack: regimes 0 and 1 and every regime that is not type 1 may be attacked. The turn
        ' regime itself is skipped and stays False.
        canAttack(0) = True
        canAttack(1) = True
        For idx2 = 2 To data.RegimeCounter
            If idx2 <> data.Turn Then
                otherVicScore = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, data.RegimeObj(idx2).id, 1, "victoryScore", 2)))
                regType3 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(idx2).id, 1)))
                If regType3 = 1 Then
                    otherVicScore = CInt(otherVicScore / 10)
                    tmp3 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(idx2).id, 2, "relation", 3)))
                    tmp4 = otherVicScore - ownVicScore
                    ' modAiLoyal starts from aiLoyal. For the marked leader, the gang-up weight is
                    ' subtracted (floor 0) and recorded in aiLoyalChange. For anyone else, their
                    ' score lead over us is added. A higher value makes the attack blocks below
                    ' more likely.
                    modAiLoyal = aiLoyal
                    aiLoyalChange(idx2) = 0
                    If gangUpValue > 0 And leaderRegime = idx2 Then
                        modAiLoyal -= gangUpValue
                        If 0 > modAiLoyal Then
                            modAiLoyal = 0
                        End If
                        aiLoyalChange(idx2) = gangUpValue
                    Else
                        modAiLoyal += tmp4
                    End If
                    ' ApproachFocus lowers loyalty as rounds pass, in up to nine 5-point steps.
                    ' Focus 30 or more after round 180 removes 45 in total.
                    If ApproachFocus >= 10 And data.Round > 50 Then
                        modAiLoyal -= 5
                    End If
                    If ApproachFocus >= 10 And data.Round > 100 Then
                        modAiLoyal -= 5
                    End If
                    If ApproachFocus >= 10 And data.Round > 150 Then
                        modAiLoyal -= 5
                    End If
                    If ApproachFocus >= 20 And data.Round > 20 Then
                        modAiLoyal -= 5
                    End If
                    If ApproachFocus >= 20 And data.Round > 80 Then
                        modAiLoyal -= 5
                    End If
                    If ApproachFocus >= 20 And data.Round > 140 Then
                        modAiLoyal -= 5
                    End If
                    If ApproachFocus >= 30 And data.Round > 60 Then
                        modAiLoyal -= 5
                    End If
                    If ApproachFocus >= 30 And data.Round > 120 Then
                        modAiLoyal -= 5
                    End If
                    If ApproachFocus >= 30 And data.Round > 180 Then
                        modAiLoyal -= 5
                    End If
                    ' An attack is blocked when loyalty and relation are both high. Each rule
                    ' pairs a loyalty floor with a relation floor that together make 140. Example:
                    ' loyalty 75 with relation 72 meets the 70/70 rule and is blocked, while
                    ' relation 65 passes every rule.
                    mayAttack = True
                    If modAiLoyal >= 110 And tmp3 >= 30 Then
                        mayAttack = False
                    End If
                    If modAiLoyal >= 100 And tmp3 >= 40 Then
                        mayAttack = False
                    End If
                    If modAiLoyal >= 90 And tmp3 >= 50 Then
                        mayAttack = False
                    End If
                    If modAiLoyal >= 80 And tmp3 >= 60 Then
                        mayAttack = False
                    End If
                    If modAiLoyal >= 70 And tmp3 >= 70 Then
                        mayAttack = False
                    End If
                    If modAiLoyal >= 60 And tmp3 >= 80 Then
                        mayAttack = False
                    End If
                    If modAiLoyal >= 50 And tmp3 >= 90 Then
                        mayAttack = False
                    End If
                    If modAiLoyal >= 40 And tmp3 >= 100 Then
                        mayAttack = False
                    End If
                    canAttack(idx2) = mayAttack
                    ai.AddLog(data.RegimeObj(idx2).Name & " ... rel=" & tmp3.ToString() & "... vicScore= " & otherVicScore.ToString() & " ... modAIloyal=" & modAiLoyal.ToString() & " .... canAttack = " & mayAttack.ToString())
                    ' When an attack is blocked, lastLookForPeace is raised to at least 100 and
                    ' stored.
                    tmp3 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(idx2).id, 2, "lastLookForPeace", 3)))
                    If tmp3 < 100 And Not mayAttack Then
                        tmp3 = 100
                        data.StringListObj(slotRegRegKeys).SetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(idx2).id, 2, "lastLookForPeace", 3, tmp3, True)
                    End If
                Else
                    canAttack(idx2) = True
                End If
            End If
        Next
        ai.AddLog("")

        ' Candidates are regimes 2 and up with any enemy strength or economic value for any SHQ.
        ' Each entry's Id is the regime index and its Data1 the desire: 0 none, 1 peace, 2 war.
        bestPlan = New SimpleList()
        For idx = 0 To ShqList.Counter
            For idx2 = 2 To data.RegimeCounter
                If enemyMilitaryValueWeAtt(idx, idx2) > 0 Or enemyEconomicValue(idx, idx2) > 0 Then
                    bestPlan.Add(idx2, 1, 0, 0, 0, 0, 0, True, False)
                End If
            Next
        Next
        bestScore = -99999
        testPlan = bestPlan.Clone()
        testPlan = bestPlan.Clone()
        ReDim prevChanger(testPlan.Counter)
        ' The test plan starts from the desires stored on the last call in aiPrevIntentionChanger.
        ' prevChanger keeps them by list position for the 0.75 factor below.
        For listIdx = 0 To testPlan.Counter
            workValue = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(testPlan.Id(listIdx)).id, 2, "aiPrevIntentionChanger", 3)))
            testPlan.Data1(listIdx) = workValue
            prevChanger(listIdx) = workValue
        Next

        ' Local search: each step scores testPlan over all SHQs and keeps it if it beats
        ' bestScore, then mutates a fresh clone of bestPlan for the next step.
        maxSteps = 100
        For stepNr = 1 To maxSteps
            allScore = 0
            For idx2 = 0 To ShqList.Counter
                logText = "STEP " & stepNr.ToString() & "." & idx2.ToString() & " : "
                totalEnemyWeDef = 0
                totalEnemyWeAtt = 0
                enemyPrize = 0
                totalAIintention = 0
                friendlyPrize = 0
                ' emptyZoneCount starts with this SHQ's empty own zones and grows by one for each
                ' included enemy that has no city.
                emptyZoneCount = shqEmptyZones(idx2)
                ' Each regime 2 and up is included if it is in the plan, and so is the turn
                ' regime. treatAsEnemy starts from isEnemy; desire 2 forces it on and desire 1
                ' forces it off.
                For idx = 2 To data.RegimeCounter
                    tmp1 = testPlan.FindNr(idx, -1, -1, -1, -1, -1)
                    planNr = tmp1
                    include = False
                    treatAsEnemy = False
                    regType4 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(idx).id, 1)))
                    If tmp1 > -1 Then
                        tmp2 = testPlan.Data1(tmp1)
                        If isEnemy(idx) Then
                            treatAsEnemy = True
                        End If
                        If tmp2 = 2 Then
                            treatAsEnemy = True
                        End If
                        If tmp2 = 1 Then
                            treatAsEnemy = False
                        End If
                        include = True
                    ElseIf idx = data.Turn Then
                        include = True
                    End If
                    If include Then
                        logText = logText & data.RegimeObj(idx).Name & " => StartModdy=100, "
                        hasCity = False
                        moddy = 100
                        ' Ten slots, of which eight are used: 0 food, 1 metal, 2 oil, 3 rare, 4
                        ' radio, 5 water, 6 pop, 7 close pop. Each slot keeps the highest value
                        ' over all zones the regime owns.
                        modArray = New Single(9) {}
                        For k = 0 To 9
                            modArray(k) = 0
                        Next
                        For k = 0 To data.StringListObj(slotZones).Length
                            zoneOwnerId = CInt(Val(data.StringListObj(slotZones).Data(k, 8)))
                            If zoneOwnerId = data.RegimeObj(idx).id Then
                                zoneId = CInt(Val(data.StringListObj(slotZones).Data(k, 0)))
                                locationId = CInt(Val(data.StringListObj(slotZones).Data(k, 6)))
                                population = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "pop", 2)))
                                population += CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "worker", 2)))
                                If locationId > 0 Then
                                    hasCity = True
                                End If
                                If idx <> data.Turn Then
                                    ' Resource slots are filled only for other regimes. Value =
                                    ' 100 × √(need/10) × rank/100. Example: food need 40 and rank
                                    ' 50 give 100 × 2 × 0.5 = 100.
                                    If foodNeed(idx2) > 0 Then
                                        modValue = CSng(100 * Math.Sqrt(foodNeed(idx2) / 10) * (foodRanking.FindWeight(zoneId, -1, -1, -1, -1, -1) / 100))
                                        If modValue > modArray(0) Then
                                            modArray(0) = modValue
                                        End If
                                    End If
                                    If metalNeed(idx2) > 0 Then
                                        modValue = CSng(100 * Math.Sqrt(metalNeed(idx2) / 10) * (metalRanking.FindWeight(zoneId, -1, -1, -1, -1, -1) / 100))
                                        If modValue > modArray(1) Then
                                            modArray(1) = modValue
                                        End If
                                    End If
                                    If oilNeed(idx2) > 0 Then
                                        modValue = CSng(100 * Math.Sqrt(oilNeed(idx2) / 10) * (oilRanking.FindWeight(zoneId, -1, -1, -1, -1, -1) / 100))
                                        If modValue > modArray(2) Then
                                            modArray(2) = modValue
                                        End If
                                    End If
                                    If rareNeed(idx2) > 0 Then
                                        modValue = CSng(100 * Math.Sqrt(rareNeed(idx2) / 10) * (rareRanking.FindWeight(zoneId, -1, -1, -1, -1, -1) / 100))
                                        If modValue > modArray(3) Then
                                            modArray(3) = modValue
                                        End If
                                    End If
                                    If radioNeed(idx2) > 0 Then
                                        modValue = CSng(100 * Math.Sqrt(radioNeed(idx2) / 10) * (radioRanking.FindWeight(zoneId, -1, -1, -1, -1, -1) / 100))
                                        If modValue > modArray(4) Then
                                            modArray(4) = modValue
                                        End If
                                    End If
                                    If waterNeed(idx2) > 0 Then
                                        modValue = CSng(100 * Math.Sqrt(waterNeed(idx2) / 10) * (waterRanking.FindWeight(zoneId, -1, -1, -1, -1, -1) / 100))
                                        If modValue > modArray(5) Then
                                            modArray(5) = modValue
                                        End If
                                    End If
                                End If
                                ' Pop value for zones with more than 10 people is 25 + 75 ×
                                ' min(population, rank)/100. Example: population 60 and rank 80
                                ' give 70.
                                If population > 10 Then
                                    modValue = CSng(25 + CSng(75 * (Math.Min(population, popRanking.FindWeight(zoneId, -1, -1, -1, -1, -1)) / 100)))
                                    If modValue > modArray(6) Then
                                        modArray(6) = modValue
                                    End If
                                End If
                                If closePopRanking.FindWeight(zoneId, -1, -1, -1, -1, -1) > 0 Then
                                    modValue = CSng(100 * (closePopRanking.FindWeight(zoneId, -1, -1, -1, -1, -1) / 100))
                                    If modValue > modArray(7) Then
                                        modArray(7) = modValue
                                    End If
                                End If
                            End If
                        Next
                        ' Soft caps keep one resource from dominating. Example: 500 becomes 200 +
                        ' 300 × 0.8 = 440, then 300 + 140 × 0.6 = 384. Every slot is finally
                        ' capped at 1500.
                        For k = 0 To 7
                            If modArray(k) > 200 Then
                                modArray(k) = 200 + CSng((modArray(k) - 200) * 0.8)
                            End If
                            If modArray(k) > 300 Then
                                modArray(k) = 300 + CSng((modArray(k) - 300) * 0.6)
                            End If
                            If modArray(k) > 450 Then
                                modArray(k) = 450 + CSng((modArray(k) - 450) * 0.4)
                            End If
                            If modArray(k) > 600 Then
                                modArray(k) = 600 + CSng((modArray(k) - 600) * 0.2)
                            End If
                            If modArray(k) > 900 Then
                                modArray(k) = 900 + CSng((modArray(k) - 900) * 0.1)
                            End If
                            If modArray(k) > 1200 Then
                                modArray(k) = 1200 + CSng((modArray(k) - 1200) * 0.05)
                            End If
                            If modArray(k) > 1500 Then
                                modArray(k) = 1500
                            End If
                        Next
                        ' moddy is a product of percentages starting from 100. Resource slots
                        ' apply only when a need exists and the slot is positive. Pop and close
                        ' pop are always applied, so a regime with no zone above 10 people or no
                        ' close-pop rank ends with moddy 0. Example: pop 70 and close pop 50 give
                        ' 100 × 0.7 × 0.5 = 35.
                        If foodNeed(idx2) > 0 AndAlso modArray(0) > 0 Then
                            moddy = moddy * modArray(0) / 100
                            logText = logText & "After FoodMod=" & moddy.ToString() & ","
                        End If
                        If metalNeed(idx2) > 0 AndAlso modArray(1) > 0 Then
                            moddy = moddy * modArray(1) / 100
                            logText = logText & "After MetalMod=" & moddy.ToString() & ","
                        End If
                        If oilNeed(idx2) > 0 AndAlso modArray(2) > 0 Then
                            moddy = moddy * modArray(2) / 100
                            logText = logText & "After OilMod=" & moddy.ToString() & ","
                        End If
                        If rareNeed(idx2) > 0 AndAlso modArray(3) > 0 Then
                            moddy = moddy * modArray(3) / 100
                            logText = logText & "After RareMod=" & moddy.ToString() & ","
                        End If
                        If radioNeed(idx2) > 0 AndAlso modArray(4) > 0 Then
                            moddy = moddy * modArray(4) / 100
                            logText = logText & "After RadioMod=" & moddy.ToString() & ","
                        End If
                        If waterNeed(idx2) > 0 AndAlso modArray(5) > 0 Then
                            moddy = moddy * modArray(5) / 100
                            logText = logText & "After WaterMod=" & moddy.ToString() & ","
                        End If
                        moddy = moddy * modArray(6) / 100
                        logText = logText & "After PopMod=" & moddy.ToString() & ","
                        moddy = moddy * modArray(7) / 100
                        logText = logText & "After ClosePopMod=" & moddy.ToString() & ". "
                        ' Compresses large values in stages. Example: 800 becomes 300 + 500 × 0.8
                        ' = 700, then 600 + 100 × 0.6 = 660. Anything above 99500 is cut to 99500.
                        If moddy < 0 Then
                            moddy = 0
                        End If
                        If moddy > 300 Then
                            moddy = 300 + CSng((moddy - 300) * 0.8)
                        End If
                        If moddy > 600 Then
                            moddy = 600 + CSng((moddy - 600) * 0.6)
                        End If
                        If moddy > 1000 Then
                            moddy = 1000 + CSng((moddy - 1000) * 0.4)
                        End If
                        If moddy > 1500 Then
                            moddy = 1500 + CSng((moddy - 1500) * 0.3)
                        End If
                        If moddy > 2000 Then
                            moddy = 2000 + CSng((moddy - 2000) * 0.25)
                        End If
                        If moddy > 3000 Then
                            moddy = 3000 + CSng((moddy - 3000) * 0.2)
                        End If
                        If moddy > 5000 Then
                            moddy = 5000 + CSng((moddy - 5000) * 0.17)
                        End If
                        If moddy > 12000 Then
                            moddy = 12000 + CSng((moddy - 12000) * 0.14)
                        End If
                        If moddy > 32000 Then
                            moddy = 32000 + CSng((moddy - 32000) * 0.1)
                        End If
                        If moddy > 64000 Then
                            moddy = 64000 + CSng((moddy - 64000) * 0.07)
                        End If
                        If moddy > 128000 Then
                            moddy = 128000 + CSng((moddy - 128000) * 0.05)
                        End If
                        If moddy > 256000 Then
                            moddy = 256000 + CSng((moddy - 256000) * 0.02)
                        End If
                        If moddy > 99500 Then
                            moddy = 99500
                        End If
                        logText = logText & "After normalization (avoid to high) = " & moddy.ToString()
                        ' For an enemy: one without a city and of type 2 or below adds an empty
                        ' zone. tmp1 (attack) and tmp3 (defence) are each 1 + a tenth of our SHQ
                        ' strength + the enemy estimate. tmp2 is the prize, economic value ×
                        ' moddy/100, with a minimum of 4.
                        If treatAsEnemy Then
                            If Not hasCity And regType4 <= 2 Then
                                emptyZoneCount += 1
                            End If
                            tmp1 = 1 + CInt(friendlyMilitaryValue(idx2) / 10) + enemyMilitaryValueWeAtt(idx2, idx)
                            tmp3 = 1 + CInt(friendlyMilitaryValue(idx2) / 10) + enemyMilitaryValueWeDef(idx2, idx)
                            tmp2 = CInt(enemyEconomicValue(idx2, idx) * moddy / 100)
                            If tmp2 < 4 Then
                                tmp2 = 4
                            End If
                            ' Type-1 enemies are scaled by round. With ApproachFocus 10 or less,
                            ' an AI enemy looks ×3, ×2 and ×1.5 stronger before rounds 10, 20 and
                            ' 30, unchanged in rounds 30–49, and weaker from round 50. A non-AI
                            ' enemy is inflated up to round 80 (×5 before round 10) and deflated
                            ' from round 120. With higher focus, the only change is deflation from
                            ' round 50.
                            If regType4 = 1 And ApproachFocus <= 10 Then
                                If ai.game.Data.RegimeObj(idx).AI Then
                                    If data.Round < 10 Then
                                        tmp1 = CInt(tmp1 / 0.33)
                                        tmp3 = CInt(tmp3 / 0.33)
                                    ElseIf data.Round < 20 Then
                                        tmp1 = CInt(tmp1 / 0.5)
                                        tmp3 = CInt(tmp3 / 0.5)
                                    ElseIf data.Round < 30 Then
                                        tmp1 = CInt(tmp1 / 0.66)
                                        tmp3 = CInt(tmp3 / 0.66)
                                    ElseIf data.Round >= 50 Then
                                        If data.Round < 70 Then
                                            tmp1 = CInt(tmp1 / 1.2)
                                            tmp3 = CInt(tmp3 / 1.2)
                                        ElseIf data.Round < 120 Then
                                            tmp1 = CInt(tmp1 / 1.4)
                                            tmp3 = CInt(tmp3 / 1.4)
                                        ElseIf data.Round < 200 Then
                                            tmp1 = CInt(tmp1 / 1.6)
                                            tmp3 = CInt(tmp3 / 1.6)
                                        Else
                                            tmp1 = CInt(tmp1 / 2)
                                            tmp3 = CInt(tmp3 / 2)
                                        End If
                                    End If
                                ElseIf data.Round < 10 Then
                                    tmp1 = CInt(tmp1 / 0.2)
                                    tmp3 = CInt(tmp3 / 0.2)
                                ElseIf data.Round < 20 Then
                                    tmp1 = CInt(tmp1 / 0.3)
                                    tmp3 = CInt(tmp3 / 0.3)
                                ElseIf data.Round < 30 Then
                                    tmp1 = CInt(tmp1 / 0.4)
                                    tmp3 = CInt(tmp3 / 0.4)
                                ElseIf data.Round < 40 Then
                                    tmp1 = CInt(tmp1 / 0.5)
                                    tmp3 = CInt(tmp3 / 0.5)
                                ElseIf data.Round < 50 Then
                                    tmp1 = CInt(tmp1 / 0.6)
                                    tmp3 = CInt(tmp3 / 0.6)
                                ElseIf data.Round < 60 Then
                                    tmp1 = CInt(tmp1 / 0.7)
                                    tmp3 = CInt(tmp3 / 0.7)
                                ElseIf data.Round < 70 Then
                                    tmp1 = CInt(tmp1 / 0.8)
                                    tmp3 = CInt(tmp3 / 0.8)
                                ElseIf data.Round < 80 Then
                                    tmp1 = CInt(tmp1 / 0.9)
                                    tmp3 = CInt(tmp3 / 0.9)
                                ElseIf data.Round >= 120 Then
                                    If data.Round < 170 Then
                                        tmp1 = CInt(tmp1 / 1.2)
                                        tmp3 = CInt(tmp3 / 1.2)
                                    ElseIf data.Round < 230 Then
                                        tmp1 = CInt(tmp1 / 1.4)
                                        tmp3 = CInt(tmp3 / 1.4)
                                    Else
                                        tmp1 = CInt(tmp1 / 1.6)
                                        tmp3 = CInt(tmp3 / 1.6)
                                    End If
                                End If
                            ElseIf regType4 = 1 And ApproachFocus > 10 AndAlso data.Round >= 50 Then
                                If data.Round < 100 Then
                                    tmp1 = CInt(tmp1 / 1.2)
                                    tmp3 = CInt(tmp3 / 1.2)
                                ElseIf data.Round < 150 Then
                                    tmp1 = CInt(tmp1 / 1.4)
                                    tmp3 = CInt(tmp3 / 1.4)
                                ElseIf data.Round < 200 Then
                                    tmp1 = CInt(tmp1 / 1.6)
                                    tmp3 = CInt(tmp3 / 1.6)
                                Else
                                    tmp1 = CInt(tmp1 / 1.8)
                                    tmp3 = CInt(tmp3 / 1.8)
                                End If
                            End If
                            ' A regime we wanted war with on the last call looks 25% weaker, which
                            ' tilts the score toward repeating that war.
                            If prevChanger(planNr) = 2 And treatAsEnemy Then
                                tmp1 = CInt(tmp1 * 0.75)
                                tmp3 = CInt(tmp3 * 0.75)
                            End If
                            ' aiHawk is floored at 60. aiHawk 150 makes type-1 enemies ×0.67;
                            ' aiHawk 60 or below makes them ×1.67.
                            If regType4 = 1 Then
                                tmp1 = CInt(tmp1 * 100 / Math.Max(60, aiHawk))
                                tmp3 = CInt(tmp3 * 100 / Math.Max(60, aiHawk))
                            End If
                            If regType4 = 1 AndAlso ApproachFocus = 0 Then
                                tmp1 = CInt(tmp1 * 1.33)
                                tmp3 = CInt(tmp3 * 1.33)
                            End If
                            ' Victory-score adjustment, applied after round 3. The Random is
                            ' seeded from GameID/4 and the regime id, so each regime gets the same
                            ' shift on every call within a game. Next(0, 20) gives 0–19, so the
                            ' shift runs from −10 to 9. It gains 10 if aiLoyal is above 66, and 10
                            ' more if above 100.
                            If regType4 = 1 And data.Round > 3 Then
                                ownScore = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, data.RegimeObj(data.Turn).id, 1, "victoryScore", 2)))
                                otherScore = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, data.RegimeObj(idx).id, 1, "victoryScore", 2)))
                                ownScore = CInt(ownScore / 10)
                                otherScore = CInt(otherScore / 10)
                                seededRandom = New Random(CInt(data.GameID / 4) + data.RegimeObj(idx).id * 20)
                                randomShift = seededRandom.Next(0, 20) - 10
                                If aiLoyal > 100 Then
                                    randomShift += 10
                                End If
                                If aiLoyal > 66 Then
                                    randomShift += 10
                                End If
                                vicDiff = ownScore - otherScore
                                ' A rival with a high score, especially one ahead of us, is made
                                ' to look weaker. Example: rival 55, us 40, shift 0. Since 55 > 50
                                ' and vicDiff is −15 < −10, its strength is ×0.25.
                                If otherScore > 50 + randomShift Then
                                    If vicDiff < -10 Then
                                        tmp1 = CInt(tmp1 * 0.25)
                                        tmp3 = CInt(tmp3 * 0.25)
                                    ElseIf vicDiff < 0 Then
                                        tmp1 = CInt(tmp1 * 0.6)
                                        tmp3 = CInt(tmp3 * 0.6)
                                    ElseIf ownScore + otherScore > 85 Then
                                        tmp1 = CInt(tmp1 * 0.4)
                                        tmp3 = CInt(tmp3 * 0.4)
                                    ElseIf ownScore + otherScore > 70 Then
                                        tmp1 = CInt(tmp1 * 0.6)
                                        tmp3 = CInt(tmp3 * 0.6)
                                    ElseIf ownScore + otherScore > 50 Then
                                        tmp1 = CInt(tmp1 * 0.8)
                                        tmp3 = CInt(tmp3 * 0.8)
                                    End If
                                ElseIf otherScore > 40 + randomShift Then
                                    If vicDiff < -10 Then
                                        tmp1 = CInt(tmp1 * 0.5)
                                        tmp3 = CInt(tmp3 * 0.5)
                                    ElseIf vicDiff < 0 Then
                                        tmp1 = CInt(tmp1 * 0.75)
                                        tmp3 = CInt(tmp3 * 0.75)
                                    ElseIf ownScore + otherScore > 85 Then
                                        tmp1 = CInt(tmp1 * 0.6)
                                        tmp3 = CInt(tmp3 * 0.6)
                                    ElseIf ownScore + otherScore > 70 Then
                                        tmp1 = CInt(tmp1 * 0.75)
                                        tmp3 = CInt(tmp3 * 0.75)
                                    ElseIf ownScore + otherScore > 50 Then
                                        tmp1 = CInt(tmp1 * 0.9)
                                        tmp3 = CInt(tmp3 * 0.9)
                                    End If
                                ElseIf otherScore > 30 + randomShift Then
                                    If vicDiff < -10 Then
                                        tmp1 = CInt(tmp1 * 0.7)
                                        tmp3 = CInt(tmp3 * 0.7)
                                    ElseIf vicDiff < 0 Then
                                        tmp1 = CInt(tmp1 * 0.85)
                                        tmp3 = CInt(tmp3 * 0.85)
                                    End If
                                End If
                            End If
                            ' Divides by navyTargetMod: a factor of 16 cuts strength to a
                            ' sixteenth, while 0.2 multiplies it by 5.
                            If navyEnabled Then
                                tmp1 = CInt(tmp1 / navyTargetMod(idx))
                                tmp3 = CInt(tmp3 / navyTargetMod(idx))
                            End If
                            totalEnemyWeAtt += tmp1
                            totalEnemyWeDef += tmp3
                            ' tmp4 keeps the final attack value, used to weight the stored
                            ' aiIntention below.
                            tmp4 = tmp1
                            logText = logText & "... enemyWeAtt = " & tmp1.ToString() & ", enemyWeDef = " & tmp3.ToString() & ", economic value = " & enemyEconomicValue(idx2, idx).ToString() & ", prize = " & tmp2.ToString()
                            ' The prize grows near the capital, and more for types above 1.
                            ' Example: prize 40 at distance 3 becomes 40 × 3 + 50 = 170 for such a
                            ' regime, but 40 × 1.5 + 25 = 85 for type 1.
                            If regType4 > 1 Then
                                If distCapital(idx) <= 2 Then
                                    tmp2 *= 4
                                    tmp2 += 100
                                ElseIf distCapital(idx) <= 4 Then
                                    tmp2 *= 3
                                    tmp2 += 50
                                ElseIf distCapital(idx) <= 8 Then
                                    tmp2 *= 2
                                    tmp2 += 25
                                End If
                            ElseIf regType4 = 1 Then
                                If distCapital(idx) <= 2 Then
                                    tmp2 *= 2
                                    tmp2 += 50
                                ElseIf distCapital(idx) <= 4 Then
                                    tmp2 = CInt(tmp2 * 1.5)
                                    tmp2 += 25
                                ElseIf distCapital(idx) <= 8 Then
                                    tmp2 = CInt(tmp2 * 1.25)
                                    tmp2 += 10
                                End If
                            End If
                            If navyTargetMod(idx) < 1 Then
                                tmp2 = CInt(tmp2 * navyTargetMod(idx))
                            End If
                            enemyPrize += tmp2
                            ' totalAIintention adds 1 + attack × stored aiIntention. After
                            ' division by the total attack it becomes a weighted average plus a
                            ' small count, and it is used only in the log.
                            tmp3 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(idx).id, 2, "aiIntention", 3)))
                            totalAIintention += 1 + tmp4 * tmp3
                        ElseIf idx = data.Turn Then
                            ' For the turn regime, the prize at stake is our own economy ×
                            ' moddy/100 × aiFear/100.
                            tmp1 = CInt(friendlyEconomicValue(idx2) * moddy / 100)
                            tmp1 = CInt(tmp1 * aiFear / 100)
                            friendlyPrize += tmp1
                            logText = logText & "...  friendly economic value = " & friendlyEconomicValue(idx2).ToString() & ", prize = " & CInt(friendlyEconomicValue(idx2) * moddy / 100).ToString()
                        End If
                        logText &= vbCrLf
                    End If
                Next
                ' An SHQ scores only if some enemy was included. If our force beats the total
                ' attack and a prize exists, the score is prize × min(3, force/attack) + 5; force
                ' 600, attack 200 and prize 150 give 455. Otherwise, if defence exists, our own
                ' prize × min(3, defence/force) + 5 is subtracted.
                score = 0
                logText = logText & "totalEnemyWeAtt = " & totalEnemyWeAtt.ToString() & ", totalEnemyWeDef = " & totalEnemyWeDef.ToString()
                If totalEnemyWeAtt > 0 Then
                    totalAIintention = CInt(totalAIintention / totalEnemyWeAtt)
                    logText = logText & ", totalAIintention = " & totalAIintention.ToString() & " "
                    ' forcePresent is the combat-weighted friendly value; a tenth of the same
                    ' figure was already added into every enemy's tmp1 and tmp3.
                    forcePresent = friendlyMilitaryValue(idx2)
                    logText = logText & ", forcePresent = " & forcePresent.ToString() & ", "
                    logText &= vbCrLf
                    If forcePresent > totalEnemyWeAtt And enemyPrize > 0 Then
                        logText &= "Friendlies win."
                        logText &= "ModScore = "
                        forceRatioMod = CSng(Math.Min(3, forcePresent / Math.Max(1, totalEnemyWeAtt)))
                        modScore = enemyPrize
                        logText = logText & modScore.ToString() & " "
                        modScore = CInt(modScore * forceRatioMod)
                        logText = logText & ", " & modScore.ToString() & " "
                        score += modScore
                        score += 5
                        logText = logText & "... Score = " & score.ToString()
                    ElseIf totalEnemyWeDef > 0 Then
                        logText &= "Enemies win."
                        logText &= "ModScore = "
                        forceRatioMod = CSng(Math.Min(3, Math.Max(1, totalEnemyWeDef) / forcePresent))
                        modScore = friendlyPrize
                        logText = logText & modScore.ToString() & " "
                        modScore = CInt(modScore * forceRatioMod)
                        logText = logText & ", " & modScore.ToString() & " "
                        score -= modScore
                        score -= 5
                        logText = logText & "... Score = " & score.ToString()
                    End If
                    ' With more than one empty zone, |score| × count/3 is subtracted whatever the
                    ' score's sign. Example: score 455 with 3 empty zones ends at 0; with 6 it
                    ' ends at −455.
                    modScore = Math.Abs(score)
                    If emptyZoneCount > 1 Then
                        modScore = CInt(score * ((emptyZoneCount - 0) / 3))
                        score -= Math.Abs(modScore)
                        logText = logText & ", (withoutcities) " & score.ToString() & " "
                    End If
                End If
                allScore += score
                logText = logText & "... SCORE = " & score.ToString() & "... ALLSCORE = " & allScore.ToString()
                logText &= vbCrLf
            Next

            ' Strict > keeps the earlier plan on ties. bestScore starts at −99999, so step 1 wins
            ' unless its total is below that.
            If allScore > bestScore Then
                bestScore = allScore
                bestPlan = testPlan.Clone()
                ai.AddLog("********NEW BEST SCORE (see below for details ) STEP " & stepNr.ToString() & ", SCORE: " & allScore.ToString())
                ai.AddLog(logText)
                ai.AddLog("******* NEW BEST SCORE (see below for resulting plan) STEP " & stepNr.ToString() & ", SCORE: " & allScore.ToString() & " *****************")
                For idx = 0 To data.RegimeCounter
                    tmp1 = testPlan.FindNr(idx, -1, -1, -1, -1, -1)
                    If tmp1 > -1 Then
                        tmp2 = testPlan.Data1(tmp1)
                        isWar = False
                        wantWar = False
                        wantPeace = False
                        If data.RegimeObj(data.Turn).RegimeRel(idx) = 0 Then
                            isWar = True
                        End If
                        If tmp2 = 2 Then
                            wantWar = True
                        End If
                        If tmp2 = 1 Then
                            wantPeace = True
                        End If
                        If Not isWar Then
                            If wantWar Then
                                ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: PEACE, DESIRE: WAR")
                            ElseIf wantPeace Then
                                ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: PEACE, DESIRE: PEACE")
                            Else
                                ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: PEACE, DESIRE: -")
                            End If
                        ElseIf wantWar Then
                            ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: WAR, DESIRE: WAR")
                        ElseIf wantPeace Then
                            ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: WAR, DESIRE: PEACE")
                        Else
                            ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: WAR, DESIRE: -")
                        End If
                    End If
                Next
                ai.AddLog("**************************")
            ElseIf stepNr <= 10 Then
                ai.AddLog("")
                ai.AddLog("******** not new best score (see below for details ) STEP " & stepNr.ToString() & ", SCORE: " & allScore.ToString())
                ai.AddLog(logText)
                ai.AddLog("*******  not new best score, BUT SHOW LOGS... STEP " & stepNr.ToString() & ", SCORE: " & allScore.ToString())
                ai.AddLog("")
                ai.AddLog(logText)
                ai.AddLog("")
                For idx = 0 To data.RegimeCounter
                    tmp1 = testPlan.FindNr(idx, -1, -1, -1, -1, -1)
                    If tmp1 > -1 Then
                        tmp2 = testPlan.Data1(tmp1)
                        isWar2 = False
                        wantWar2 = False
                        wantPeace2 = False
                        If data.RegimeObj(data.Turn).RegimeRel(idx) = 0 Then
                            isWar2 = True
                        End If
                        If tmp2 = 2 Then
                            wantWar2 = True
                        End If
                        If tmp2 = 1 Then
                            wantPeace2 = True
                        End If
                        If Not isWar2 Then
                            If wantWar2 Then
                                ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: PEACE, DESIRE: WAR")
                            ElseIf wantPeace2 Then
                                ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: PEACE, DESIRE: PEACE")
                            Else
                                ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: PEACE, DESIRE: -")
                            End If
                        ElseIf wantWar2 Then
                            ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: WAR, DESIRE: WAR")
                        ElseIf wantPeace2 Then
                            ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: WAR, DESIRE: PEACE")
                        Else
                            ai.AddLog(data.RegimeObj(idx).Name & " CURRENT REL: WAR, DESIRE: -")
                        End If
                    End If
                Next
            Else
                ai.AddLog("not new best score, loop=" & stepNr.ToString() & ", SCORE: " & allScore.ToString())
            End If

            ' Mutation schedule, applied to a clone of the best plan. After steps 1–24, every
            ' desire is reset to 0 and one change is made, so steps 2–25 test single changes from
            ' a blank plan. After steps 25–49 one change is made, after 50–65 two, after 66–79
            ' four and after 80–100 six.
            testPlan = bestPlan.Clone()
            changes = Math.Min(1 + CInt(testPlan.Counter / 2), 3)
            changes = DrawMod.RandyNumber.Next(1, changes + 1)
            If stepNr < maxSteps * 0.25 Then
                changes = 1
                For listIdx = 0 To testPlan.Counter
                    testPlan.Data1(listIdx) = 0
                Next
            End If
            If stepNr < maxSteps * 0.5 Then
                changes = 1
            ElseIf stepNr < maxSteps * 0.66 Then
                changes = 2
            ElseIf stepNr < maxSteps * 0.8 Then
                changes = 4
            Else
                changes = 6
            End If
            For listIdx = 1 To changes
                ' Picks a regime by weight and sets the opposite of its current relation: peace
                ' for an enemy, war otherwise. A non-enemy we may not attack is set back to 0.
                ' DrawMod.RandyNumber is not seeded here, so the search can differ between runs.
                tmp1 = testPlan.GetRandomIdbasedOnWeight()
                tmp2 = testPlan.FindNr(tmp1, -1, -1, -1, -1, -1)
                If tmp2 > -1 Then
                    If isEnemy(tmp1) Then
                        testPlan.Data1(tmp2) = 1
                    Else
                        testPlan.Data1(tmp2) = 2
                    End If
                    If Not isEnemy(tmp1) And Not canAttack(tmp1) Then
                        testPlan.Data1(tmp2) = 0
                    End If
                End If
            Next
        Next

        ' Post-processing of bestPlan. minorTargetScore starts at 100 − aiHawk. With aiHawk 100,
        ' any type-2 regime that is not an enemy and has positive total economic value can become
        ' minorTarget.
        atWarWithMinor = False
        enemyMilitaryAtWar = 0
        minorTarget = -1
        minorTargetScore = 100 - aiHawk
        totalFriendlyMilitary = 0
        minorWarWish = 0
        majorWarWish = 0
        minorWarsActive = 0
        majorWarsActive = 0
        For idx2 = 0 To ShqList.Counter
            totalFriendlyMilitary += friendlyMilitaryValue(idx2)
        Next
        For idx = 0 To testPlan.Counter
            tmp1 = testPlan.Id(idx)
            If tmp1 > -1 Then
                regType5 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(tmp1).id, 1)))
                ' Counts current wars by type from isEnemy. The ids come from testPlan; since both
                ' lists are clones, they sit in the same positions as bestPlan's.
                If regType5 = 1 AndAlso isEnemy(tmp1) Then
                    majorWarsActive += 1
                End If
                If regType5 = 2 Then
                    If isEnemy(tmp1) Then
                        atWarWithMinor = True
                        tmp2 = 0
                        For idx2 = 0 To ShqList.Counter
                            If enemyMilitaryValueWeAtt(idx2, tmp1) > tmp2 Then
                                tmp2 = enemyMilitaryValueWeAtt(idx2, tmp1)
                            End If
                        Next
                        enemyMilitaryAtWar += tmp2
                        ' A war on a type-2 regime counts as active if its largest per-SHQ attack
                        ' estimate exceeds a fortieth of our total force, or before round 20. A
                        ' total of 4000 gives a threshold of 100.
                        If tmp2 > totalFriendlyMilitary / 40 Or data.Round < 20 Then
                            minorWarsActive += 1
                        End If
                    End If
                    tmp2 = 0
                    For idx2 = 0 To ShqList.Counter
                        tmp2 += enemyEconomicValue(idx2, tmp1)
                    Next
                    If Not isEnemy(tmp1) AndAlso tmp2 > minorTargetScore Then
                        minorTargetScore = tmp2
                        minorTarget = tmp1
                    End If
                End If
                ' War wishes are counted from the desires in bestPlan.
                If bestPlan.FindData(tmp1, 1) = 2 Then
                    If regType5 = 1 Then
                        majorWarWish += 1
                    ElseIf regType5 = 2 Then
                        minorWarWish += 1
                    End If
                End If
            End If
        Next

        ' If active type-2 wars already number at least half of the wished ones, war desires on
        ' type-2 regimes are dropped. The exception is when the navy is enabled and the island
        ' factor is above 2. Example: 1 active and 2 wished gives 2 ≥ 2, so the desires are
        ' dropped.
        If minorWarsActive * 2 >= minorWarWish Then
            For idx = 0 To bestPlan.Counter
                If bestPlan.Data1(idx) = 2 Then
                    tmp1 = testPlan.Id(idx)
                    regType6 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(tmp1).id, 1)))
                    If regType6 = 2 Then
                        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() Then
                            If islandForceMod(tmp1) <= 2 Then
                                bestPlan.Data1(idx) = 0
                            End If
                        Else
                            bestPlan.Data1(idx) = 0
                        End If
                    End If
                End If
            Next
        Else
            ' Otherwise at most two type-2 war desires survive, weighted by summed economy ×
            ' max(1, navyTargetMod). With three or more, every entry from position 2 on is reset
            ' to 0 after ReverseSort. A dropped minorTarget is replaced by the entry at position
            ' 0.
            maxMinorWars = 2
            minorWarList = New SimpleList()
            For idx = 0 To bestPlan.Counter
                If bestPlan.Data1(idx) = 2 Then
                    tmp1 = bestPlan.Id(idx)
                    regType7 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(tmp1).id, 1)))
                    If regType7 = 2 Then
                        tmp2 = 0
                        For idx2 = 0 To ShqList.Counter
                            tmp2 += enemyEconomicValue(idx2, tmp1)
                        Next
                        tmp2 = CInt(tmp2 * Math.Max(1.0F, navyTargetMod(tmp1)))
                        minorWarList.AddWeight(tmp1, tmp2, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            Next
            If minorWarList.Counter >= maxMinorWars Then
                minorWarList.ReverseSort()
                For idx2 = maxMinorWars To minorWarList.Counter
                    If minorWarList.Id(idx2) = minorTarget Then
                        minorTarget = minorWarList.Id(0)
                    End If
                    tmp3 = bestPlan.FindNr(minorWarList.Id(idx2), -1, -1, -1, -1, -1)
                    If tmp3 > -1 Then
                        bestPlan.Data1(tmp3) = 0
                    End If
                Next
            End If
        End If
        ' The minor target is cancelled when a current type-2 war already ties up more than total
        ' force / (2 × (Counter + 2)). A total of 4000 with Counter 3 gives 400.
        If atWarWithMinor And enemyMilitaryAtWar > CInt(totalFriendlyMilitary / (2 * (testPlan.Counter + 2))) Then
            minorTarget = -1
        End If

        ai.AddLog("")
        ai.AddLog("EXECUTION...")
        ' Execution: for each plan entry, reads the stored aiIntention, aiHatred and aiLove, then
        ' nudges intention by current state and desire. Lower intention pairs with war, since this
        ' loop forces 0 for chosen targets.
        For idx = 0 To bestPlan.Counter
            tmp1 = bestPlan.Id(idx)
            regType8 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(tmp1).id, 1)))
            tmp2 = bestPlan.Data1(idx)
            tmp3 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(tmp1).id, 2, "aiIntention", 3)))
            aiHatredValue = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(tmp1).id, 2, "aiHatred", 3)))
            tmp8 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(tmp1).id, 2, "aiLove", 3)))
            tmp4 = tmp3
            atWar = False
            desireWar = False
            desirePeace = False
            If data.RegimeObj(data.Turn).RegimeRel(tmp1) = 0 Then
                atWar = True
            End If
            If tmp2 = 2 Then
                desireWar = True
            End If
            If tmp2 = 1 Then
                desirePeace = True
            End If
            If atWar Then
                If desireWar Then
                    ai.AddLog(data.RegimeObj(tmp1).Name & " CURRENT REL: WAR, DESIRE: WAR")
                    ' Desiring war lowers intention by a tenth of aiHawk when it is above 20, then
                    ' by 3, 2 and 1 more past 50, 40 and 20. Example: 55 with aiHawk 100 becomes
                    ' 45, then 43, then 42.
                    If tmp3 > 20 Then
                        tmp3 -= CInt(10 * aiHawk / 100)
                    End If
                    If tmp3 > 50 Then
                        tmp3 -= 3
                    End If
                    If tmp3 > 40 Then
                        tmp3 -= 2
                    End If
                    If tmp3 > 20 Then
                        tmp3 -= 1
                    End If
                ElseIf desirePeace Then
                    ai.AddLog(data.RegimeObj(tmp1).Name & " CURRENT REL: WAR, DESIRE: PEACE")
                    ' Desiring peace while at war raises intention by a tenth of aiFear, but only
                    ' while it is below 50. At peace the limit is 80.
                    If tmp3 < 50 Then
                        tmp3 += CInt(10 * aiFear / 100)
                    End If
                Else
                    ai.AddLog(data.RegimeObj(tmp1).Name & " CURRENT REL: WAR, DESIRE: -")
                    If tmp3 > 20 Then
                        tmp3 -= CInt(10 * aiHawk / 100)
                    End If
                End If
            ElseIf desireWar Then
                ai.AddLog(data.RegimeObj(tmp1).Name & " CURRENT REL: PEACE, DESIRE: WAR")
                If tmp3 > 20 Then
                    tmp3 -= CInt(10 * aiHawk / 100)
                End If
                If tmp3 > 50 Then
                    tmp3 -= 3
                End If
                If tmp3 > 40 Then
                    tmp3 -= 2
                End If
                If tmp3 > 20 Then
                    tmp3 -= 1
                End If
                ' Navy targets fall a further 6 at factor 2 and 6 more at factor 6, for −12 in
                ' total.
                If navyTargetMod(tmp1) >= 2 Then
                    tmp3 -= 6
                End If
                If navyTargetMod(tmp1) >= 6 Then
                    tmp3 -= 6
                End If
            ElseIf desirePeace Then
                ai.AddLog(data.RegimeObj(tmp1).Name & " CURRENT REL: PEACE, DESIRE: PEACE")
                If tmp3 < 80 Then
                    tmp3 += CInt(10 * aiFear / 100)
                End If
            Else
                ai.AddLog(data.RegimeObj(tmp1).Name & " CURRENT REL: PEACE, DESIRE: -")
                If tmp3 < 80 Then
                    tmp3 += CInt(10 * aiFear / 100)
                End If
            End If
            ' The desire is stored for the next call, where it seeds testPlan and triggers the
            ' 0.75 factor.
            data.StringListObj(slotRegRegKeys).SetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(tmp1).id, 2, "aiPrevIntentionChanger", 3, tmp2, True)
            ' Floored at aiLove and then capped at 100 − aiHatred, so hatred wins any conflict:
            ' love 70 with hatred 50 ends at 50. The value is then clamped to 0–100.
            If tmp3 < tmp8 Then
                tmp3 = tmp8
            End If
            If tmp3 > 100 - aiHatredValue Then
                tmp3 = 100 - aiHatredValue
            End If
            If tmp3 < 0 Then
                tmp3 = 0
            End If
            If tmp3 > 100 Then
                tmp3 = 100
            End If
            ' Caps intention by how strong this regime is against our unmodified force, with enemy
            ' strength taken as the average of defence and attack over all SHQs. Ratio bands run
            ' from 40 (≤ 50%) to 100 (over 400%). Example: enemy 900 against 600 gives ratio 150
            ' and a cap of 60. friendlySum is floored at 1 to avoid dividing by zero.
            workValue = 0
            friendlySum = 0
            For idx2 = 0 To ShqList.Counter
                workValue += CInt((enemyMilitaryValueWeDef(idx2, tmp1) + enemyMilitaryValueWeAtt(idx2, tmp1)) / 2)
                friendlySum += friendlyMilitaryValueUnMod(idx2)
            Next
            If friendlySum < 1 Then
                friendlySum = 1
            End If
            ratio = CInt(100 * workValue / friendlySum)
            If ratio <= 50 Then
                newIntention = 40
            ElseIf ratio <= 100 Then
                newIntention = 50
            ElseIf ratio <= 150 Then
                newIntention = 60
            ElseIf ratio <= 200 Then
                newIntention = 70
            ElseIf ratio <= 300 Then
                newIntention = 80
            ElseIf ratio <= 400 Then
                newIntention = 90
            Else
                newIntention = 100
            End If
            If tmp3 > newIntention Then
                tmp3 = newIntention
            End If
            ' A type-1 regime we are at peace with, do not want war with and may not attack gets
            ' its stored relation value, which replaces the caps above.
            If regType8 = 1 And Not atWar And Not desireWar Then
                relation = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(tmp1).id, 2, "relation", 3)))
                If Not canAttack(tmp1) Then
                    tmp3 = relation
                End If
            End If
            newIntention = tmp3
            ' The faction adjustment applies only when the regimes list has a column 13 and this
            ' regime has a faction. Type-1 targets get the full factionMod; others get its signed
            ' square root, e.g. −9 gives −3.
            If data.StringListObj(slotRegimes).Width >= 13 Then
                factionId = CInt(Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 13)))
                If factionId > 0 Then
                    factionMod = CInt(Val(data.StringListObj(slotImod).GetData(0, factionId, 7)))
                    factionValue = CInt(Val(data.StringListObj(slotFactions).GetData2(12, factionId, 3, data.RegimeObj(data.Turn).id, 0)))
                    regType8 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(tmp1).id, 1)))
                    If regType8 = 1 Then
                        newIntention += factionMod
                    ElseIf factionMod < 1 Then
                        newIntention -= CInt(Math.Sqrt(Math.Abs(factionMod)))
                    ElseIf factionMod > 0 Then
                        newIntention += CInt(Math.Sqrt(factionMod))
                    End If
                    ' For type-1 targets, collects their values for every profile key flagged 1 in
                    ' slotProfileDoc and scales intention by similarity. similarityMod = 100 + 10
                    ' × similarity, clamped to 0–100, so only negative similarity lowers
                    ' intention: −3 gives ×0.7, and −10 or less gives 0.
                    profileValue = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(tmp1).id, 1)))
                    If profileValue = 1 Then
                        profileList = New SimpleStringList()
                        For idx2 = 0 To data.StringListObj(slotProfileDoc).Length
                            profileFlag = CInt(Val(data.StringListObj(slotProfileDoc).Data(idx2, 2)))
                            If profileFlag = 1 Then
                                profileKey = data.StringListObj(slotProfileDoc).Data(idx2, 0)
                                profileValue = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, data.RegimeObj(tmp1).id, 1, profileKey, 2)))
                                profileList.Add(profileKey, profileValue, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next
                        secondValue = ai.game.EventRelatedObj.Helper_GetSimilarityWithFaction(profileList, factionValue)
                        similarityMod = 100 + secondValue * 10
                        If similarityMod < 0 Then
                            similarityMod = 0
                        End If
                        If similarityMod > 100 Then
                            similarityMod = 100
                        End If
                        newIntention = CInt(newIntention * (similarityMod / 100))
                    End If
                End If
            End If
            ' Type-1 targets are kept within bands. At peace without a war desire: at least 40. At
            ' peace wanting war: at most 20. At war not wanting war: at least 30. At war wanting
            ' war: at most 10.
            If regType8 = 1 Then
                If Not atWar And Not desireWar AndAlso newIntention < 40 Then
                    newIntention = 40
                End If
                If Not atWar And desireWar AndAlso newIntention > 20 Then
                    newIntention = 20
                End If
                If atWar And (desirePeace Or Not desireWar) AndAlso newIntention < 30 Then
                    newIntention = 30
                End If
                If atWar And (Not desirePeace And desireWar) AndAlso newIntention > 10 Then
                    newIntention = 10
                End If
            End If
            ' Chosen targets are forced to 0: a minor target we want war with, a marked leader
            ' and, when the navy is in use, any iWar regime whose Data1 is 1.
            If minorTarget = tmp1 And desireWar Then
                newIntention = 0
            End If
            If targetLeader(tmp1) Then
                newIntention = 0
            End If
            If navyEnabled AndAlso Not iNotUsingNavy AndAlso Not IsNothing(iWar) Then
                For idx2 = 0 To iWar.Counter
                    If iWar.Id(idx2) > 0 And iWar.Data1(idx2) = 1 AndAlso data.RegimeObj(tmp1).id = iWar.Id(idx2) Then
                        newIntention = 0
                    End If
                Next
            End If
            If newIntention < 0 Then
                newIntention = 0
            End If
            If newIntention > 100 Then
                newIntention = 100
            End If
            data.StringListObj(slotRegRegKeys).SetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(tmp1).id, 2, "aiIntention", 3, newIntention, False)
            ' tmp5 is the change from the aiIntention read before adjustment, used only in the log
            ' line.
            tmp5 = newIntention - tmp4
            ai.AddLog("---> AI Relation Objective with " & data.RegimeObj(tmp1).Name & " changed with " & tmp5.ToString() & " to = " & newIntention.ToString())
            ' Between two AI regimes, a type-1 relation above the new intention drops by 10 (floor
            ' 0) and is written in both directions, so the pair stays equal. Example: relation 55
            ' with intention 40 gives 45 both ways.
            If data.RegimeObj(data.Turn).AI AndAlso data.RegimeObj(tmp1).AI Then
                regType8 = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(tmp1).id, 1)))
                If regType8 = 1 Then
                    tmp3 = CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(tmp1).id, 2, "relation", 3)))
                    If tmp3 > newIntention Then
                        tmp3 -= 10
                        If tmp3 < 0 Then
                            tmp3 = 0
                        End If
                        data.StringListObj(slotRegRegKeys).SetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(tmp1).id, 2, "relation", 3, tmp3, False)
                        data.StringListObj(slotRegRegKeys).SetData3(0, data.RegimeObj(tmp1).id, 1, data.RegimeObj(data.Turn).id, 2, "relation", 3, tmp3, False)
                    End If
                End If
            End If
        Next
        ' Writes the strategy log, including the search steps and the execution lines, under
        ' regimePrefix.
        ai.WriteLog(regimePrefix)
    End Sub

End Class
