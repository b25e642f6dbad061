' Sets the strategic AI's long-term path weights and rates the regime's OOB types. SetPaths
' averages friendly and enemy economic and military values over the SHQ entries and counts only
' rivals whose zones pass the neighbour test against the regime's zones. It turns the resulting
' ratios into offensive/defensive, economy and tech targets, then moves each stored path field one
' sixth of the way toward its target. GetWeightedReinfLists totals unit strength per reinforcement
' type, either for the regime's own units or for neighbouring rivals weighted by hostility.
' SetOOBratingList scores each OOB type from combat-matrix ratios and normalised production costs
' into OobRatingList; SetPaths and GetWeightedReinfLists both rebuild the current regime's
' regimeZoneList entry before reading it.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Public Class Shadow_Strategic_AI

    ''' <summary>
    ''' Index into data.StringListObj of the regime OOB table; SetOOBratingList reads column 0 as
    ''' the OOB type id, column 1 as the owning regime id and column 4 as a gate that must be at
    ''' least 1.
    ''' </summary>
    Public slotRegimeOobs As Integer
    ''' <summary>
    ''' Index into data.StringListObj of the regime-pair key table, read with GetData3 by this
    ''' regime id, other regime id and a key name ("aiIntention", "relation", "dipClear"), value in
    ''' column 3.
    ''' </summary>
    Public slotRegRegKeys As Integer
    ''' <summary>
    ''' Index into data.StringListObj of the table keyed by faction id in column 0, whose columns 9,
    ''' 10 and 11 give the tech, eco and war overrule values used by SetPaths.
    ''' </summary>
    Public slotImod As Integer

    ''' <summary>
    ''' Friendly economic value per SHQ entry, indexed the same way as ShqList; SetPaths sums it and
    ''' divides by the entry count.
    ''' </summary>
    Public friendlyEconomicValue() As Integer
    ''' <summary>
    ''' Economic value per (SHQ entry, regime index); SetPaths adds it in full for hostile
    ''' neighbours and divided by 2 to 9 for less hostile ones.
    ''' </summary>
    Public enemyEconomicValue(,) As Integer
    ''' <summary>
    ''' Defending-side military value per (SHQ entry, regime index), averaged with
    ''' enemyMilitaryValueWeAtt to give one enemy military figure per pair.
    ''' </summary>
    Public enemyMilitaryValueWeDef(,) As Integer

    ''' <summary>
    ''' Zone-number lists per regime index; the entry for data.Turn is rebuilt from the zone table
    ''' on each SetPaths or forEnemy call, and every entry is made non-Nothing so the neighbour
    ''' loops can read Counter.
    ''' </summary>
    Public regimeZoneList() As SimpleList

    ''' <summary>
    ''' Result of SetOOBratingList: Id is the OOB type, Weight the averaged combat rating times
    ''' 1000, and Data1 the quality tier (5 down to 2) that produced the entry.
    ''' </summary>
    Public OobRatingList As SimpleList

    ''' <summary>
    ''' Recomputes the path fields from the current balance of power; it clears and rewrites the AI
    ''' log, and the path fields keep their values between calls so repeated calls converge toward
    ''' the targets.
    ''' </summary>
    Public Sub SetPaths(ByRef aiEconomic As Shadow_Economic_AI)
        Dim logCr As String = "8500_AI_SetPaths"
        Dim bestShqStage As Integer
        Dim aiFactionId As Integer
        Dim techPath_Intention As Integer
        Dim ecoPath_Intention As Integer
        Dim warPath_Intention As Integer
        Dim totFriendEcoValue As Integer
        Dim totEnemyEcoValue As Integer
        Dim totFriendMilValue As Integer
        Dim totEnemyMilValue As Integer
        Dim newEcoAmerican As Integer
        Dim newEcoSoviet As Integer
        Dim newEcoGerman As Integer
        Dim newTechArtillery As Integer
        Dim newTechEconomy As Integer
        Dim newTechMilitary As Integer
        Dim offensiveIntention As Integer
        Dim defensiveIntention As Integer

        Dim rN As Integer
        Dim r As Integer
        Dim p As Integer
        Dim zone1 As Integer
        Dim zone2 As Integer
        Dim u As Integer
        Dim ruleapplies As Boolean
        Dim ruleapplies2 As Boolean
        Dim relClear As Integer
        Dim aiIntent As Integer
        Dim rRegime As Integer
        Dim relVal As Integer
        ai.ClearLog()
        ai.AddLog("")
        ai.AddLog(logCr)
        ai.AddLog("")

        ' Highest Data1 value among SHQ entries, never below 0; it is only written to the log.
        bestShqStage = 0
        For p = 0 To ShqList.Counter
            If ShqList.Data1(p) > bestShqStage Then
                bestShqStage = ShqList.Data1(p)
            End If
        Next p
        ' Faction id comes from column 13 of this regime's row; when it is 0 or less the three
        ' overrule values stay 0 and no overrule is applied below.
        aiFactionId = Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 13))
        If aiFactionId > 0 Then
            techPath_Intention = Val(data.StringListObj(slotImod).GetData(0, aiFactionId, 9))
            ecoPath_Intention = Val(data.StringListObj(slotImod).GetData(0, aiFactionId, 10))
            warPath_Intention = Val(data.StringListObj(slotImod).GetData(0, aiFactionId, 11))
        End If

        totFriendEcoValue = 0
        totEnemyEcoValue = 0
        totFriendMilValue = 0
        totEnemyMilValue = 0
        ' Each regime index gets a list; only the current turn's entry is rebuilt, and the others
        ' keep their contents or start empty when they were Nothing.
        For rN = 0 To data.RegimeCounter
            If IsNothing(regimeZoneList(rN)) Then
                regimeZoneList(rN) = New SimpleList
            End If
            ' The list is stored under data.Turn but filled with zones whose owner column (8)
            ' equals RegimeId, so both must refer to the same regime for the neighbour test to
            ' work.
            If rN = data.Turn Then
                regimeZoneList(rN) = New SimpleList
                For r = 0 To data.StringListObj(slotZones).Length
                    zone1 = Val(data.StringListObj(slotZones).Data(r, 8)) 'Get the owning regime
                    zone2 = Val(data.StringListObj(slotZones).Data(r, 0)) 'Get the zone number
                    If zone1 = RegimeId Then
                        regimeZoneList(rN).Add(zone2, 1, 0, 0, 0, 0, 0, True, False)
                    End If
                Next r
            End If
        Next rN

        ' The enemy sums are rebuilt for every SHQ entry, so a rival's values are added once per
        ' entry and the totals are later divided by the entry count.
        For p = 0 To ShqList.Counter
            'Calculate friendly and enemy values:
            totFriendEcoValue = totFriendEcoValue + friendlyEconomicValue(p)
            totFriendMilValue = totFriendMilValue + friendlyMilitaryValue(p)
            For rN = 0 To data.RegimeCounter
                If rN <> data.Turn Then
                    ruleapplies = False
                    ruleapplies2 = False
                    ' Column 1 of the other regime's row is a category code; only values below 4
                    ' can make a regime count as an enemy here.
                    rRegime = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(rN).id, 1))
                    aiIntent = Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(rN).id, 2, "aiIntention", 3))
                    relVal = Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(rN).id, 2, "relation", 3))
                    relClear = Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(rN).id, 2, "dipClear", 3))
                    ' Compares every own zone with every zone of the other regime; any
                    ' neighbouring pair marks a shared border, and the log line is written once
                    ' per such pair for each SHQ entry.
                    For r = 0 To regimeZoneList(data.Turn).Counter
                        For u = 0 To regimeZoneList(rN).Counter
                            zone1 = regimeZoneList(data.Turn).Id(r)  'Get the zone number
                            zone2 = regimeZoneList(rN).Id(u)  'Get the zone number
                            If DrawMod.TGame.EventRelatedObj.Helper_AreZonesNeighbour("SE_Data", zone1, zone2) = True Then
                                ruleapplies2 = True
                                ai.AddLog("* Has border with " & data.RegimeObj(rN).Name)
                            End If
                        Next u
                    Next r
                    ' Categories 1 and 3, or 2 with dipClear set, count as hostile only while
                    ' RegimeRel toward that regime is 0.
                    If (rRegime = 1 Or (rRegime = 2 And relClear = 1) Or rRegime = 3) AndAlso data.RegimeObj(data.Turn).RegimeRel(rN) = 0 Then
                        ruleapplies = True
                    End If
                    ' Otherwise a category below 4 still counts as hostile when its aiIntention is
                    ' under 30 or its relation is under 20.
                    If ruleapplies = False And rRegime < 4 Then
                        If aiIntent < 30 Or relVal < 20 Then
                            ruleapplies = True
                        End If
                    End If
                    ' Only bordering regimes add to the enemy totals; hostile ones add full
                    ' values, while others with category below 4 add scaled-down values.
                    If ruleapplies = True And ruleapplies2 = True Then
                        totEnemyEcoValue = totEnemyEcoValue + enemyEconomicValue(p, rN)
                        totEnemyMilValue = totEnemyMilValue + CInt((enemyMilitaryValueWeAtt(p, rN) + enemyMilitaryValueWeDef(p, rN)) / 2)
                    ElseIf ruleapplies2 = True And rRegime < 4 Then
                        'Reduce the values if the relation is not strictly hostile:
                        If relVal >= 66 Then
                            zone1 = 9
                        ElseIf relVal >= 50 Then
                            zone1 = 7
                        ElseIf relVal >= 35 Then
                            zone1 = 5
                        ElseIf relVal >= 26 Then
                            zone1 = 3
                        Else
                            zone1 = 2
                        End If
                        ' Worked example: relation 40 picks divisor 5, so economic value 100 adds
                        ' 20, and attack 60 plus defence 40 adds (60+40)/(2*5) = 10 to military.
                        totEnemyEcoValue = totEnemyEcoValue + CInt(enemyEconomicValue(p, rN) / zone1)
                        totEnemyMilValue = totEnemyMilValue + CInt((enemyMilitaryValueWeAtt(p, rN) + enemyMilitaryValueWeDef(p, rN)) / (2 * zone1))
                    End If
                End If
            Next rN
        Next p
        ' Turns the sums into per-entry averages; Math.Max keeps the divisor at 1 when ShqList is
        ' empty (Counter -1), in which case all totals are already 0.
        zone1 = Math.Max(1, ShqList.Counter + 1)
        totFriendEcoValue = CInt(totFriendEcoValue / zone1)
        totEnemyEcoValue = CInt(totEnemyEcoValue / zone1)
        totFriendMilValue = CInt(totFriendMilValue / zone1)
        totEnemyMilValue = CInt(totEnemyMilValue / zone1)

        ai.AddLog("")
        ai.AddLog("Best SHQ Stage = " & bestShqStage.ToString)
        ai.AddLog("AI Faction ID = " & aiFactionId.ToString)
        ai.AddLog("Tech Path Overrule = " & techPath_Intention.ToString)
        ai.AddLog("Eco Path Overrule = " & ecoPath_Intention.ToString)
        ai.AddLog("War Path Overrule = " & warPath_Intention.ToString)
        ai.AddLog("Total Friendly Eco = " & totFriendEcoValue.ToString)
        ai.AddLog("Total Enemy Eco = " & totEnemyEcoValue.ToString)
        ai.AddLog("Total Friendly Mil = " & totFriendMilValue.ToString)
        ai.AddLog("Total Enemy Mil = " & totEnemyMilValue.ToString)
        ai.AddLog("")

        ' Offensive share rises with the friendly-to-enemy military ratio, e.g. friendly 250 vs
        ' enemy 100 passes the 2x test and gives 70/30; with both at 0 every test fails and the
        ' result is 10/90, while any friendly value against 0 gives 90/10.
        If totFriendMilValue > totEnemyMilValue * 4 Then
            offensiveIntention = 90
            defensiveIntention = 10
        ElseIf totFriendMilValue > totEnemyMilValue * 3 Then
            offensiveIntention = 80
            defensiveIntention = 20
        ElseIf totFriendMilValue > totEnemyMilValue * 2 Then
            offensiveIntention = 70
            defensiveIntention = 30
        ElseIf totFriendMilValue > totEnemyMilValue * 1.5 Then
            offensiveIntention = 60
            defensiveIntention = 40
        ElseIf totFriendMilValue > totEnemyMilValue Then
            offensiveIntention = 40
            defensiveIntention = 60
        ElseIf totFriendMilValue > totEnemyMilValue * 0.5 Then
            offensiveIntention = 30
            defensiveIntention = 70
        Else
            offensiveIntention = 10
            defensiveIntention = 90
        End If
        ' War overrule 1 scales offence by 1.5 capped at 100 (70 becomes 100, defence 0); overrule
        ' 2 does the same for defence; the pair is kept summing to 100.
        If warPath_Intention > 0 Then
            If warPath_Intention = 1 Then
                offensiveIntention = Math.Min(100, CInt(offensiveIntention * 1.5))
                defensiveIntention = 100 - offensiveIntention
            End If
            If warPath_Intention = 2 Then
                defensiveIntention = Math.Min(100, CInt(defensiveIntention * 1.5))
                offensiveIntention = 100 - defensiveIntention
            End If
        End If

        ' Economy ratio picks the eco targets and may further push the war split; when friendly
        ' economy is more than twice the enemy's but friendly military is below the enemy's, no
        ' branch matches and the eco targets stay 0 until the floor of 20 below.
        If totFriendEcoValue > 2 * totEnemyEcoValue Then
            If totFriendMilValue >= 3 * totEnemyMilValue Then
                newEcoSoviet = 25
                newEcoAmerican = 25
                newEcoGerman = 50
                offensiveIntention = Math.Min(100, offensiveIntention * 2)
                defensiveIntention = 100 - offensiveIntention
            ElseIf totFriendMilValue >= 3 * totEnemyMilValue Then
                newEcoSoviet = 50
                newEcoAmerican = 50
                newEcoGerman = 0
                offensiveIntention = Math.Min(100, CInt(offensiveIntention * 1.5))
                defensiveIntention = 100 - offensiveIntention
            ElseIf totFriendMilValue >= totEnemyMilValue Then
                newEcoSoviet = 75
                newEcoAmerican = 25
                newEcoGerman = 0
                defensiveIntention = Math.Min(100, CInt(defensiveIntention * 1.5))
                offensiveIntention = 100 - defensiveIntention
            End If
        ElseIf totFriendEcoValue < 0.66 * totEnemyEcoValue Then
            ' Weaker economy but military at least 1.5x: offence becomes 30 plus three times its
            ' value, e.g. 30 gives 120, capped to 100.
            If totFriendMilValue >= 1.5 * totEnemyMilValue Then
                newEcoSoviet = 100
                newEcoAmerican = 0
                newEcoGerman = 0
                offensiveIntention = Math.Min(100, 30 + offensiveIntention * 3)
                defensiveIntention = 100 - offensiveIntention
            ElseIf totFriendMilValue >= totEnemyMilValue Then
                newEcoSoviet = 70
                newEcoAmerican = 30
                newEcoGerman = 0
            Else
                newEcoSoviet = 50
                newEcoAmerican = 50
                newEcoGerman = 0
                defensiveIntention = Math.Min(100, CInt(defensiveIntention * 1.5))
                offensiveIntention = 100 - defensiveIntention
            End If
        Else
            ' Roughly balanced economies, between 0.66x and 2x, leave the war split unchanged and
            ' give equal eco targets.
            newEcoSoviet = 33
            newEcoAmerican = 33
            newEcoGerman = 33
        End If

        ' Eco overrule boosts one target to 20 plus 1.5 times its value, e.g. 33 becomes 20 +
        ' CInt(49.5) = 70 with banker's rounding; the targets are not normalised to sum to 100.
        If ecoPath_Intention > 0 Then
            If ecoPath_Intention = 1 Then
                newEcoAmerican = Math.Min(100, 20 + CInt(newEcoAmerican * 1.5))
            End If
            If ecoPath_Intention = 2 Then
                newEcoGerman = Math.Min(100, 20 + CInt(newEcoGerman * 1.5))
            End If
            If ecoPath_Intention = 3 Then
                newEcoSoviet = Math.Min(100, 20 + CInt(newEcoSoviet * 1.5))
            End If
        End If

        ' Tech targets start equal and the tech overrule only doubles one of them, so 33 becomes
        ' 66 while the others stay 33.
        newTechArtillery = 33
        newTechEconomy = 33
        newTechMilitary = 33
        If techPath_Intention > 0 Then
            If techPath_Intention = 1 Then
                newTechMilitary = Math.Min(100, newTechMilitary * 2)
            End If
            If techPath_Intention = 2 Then
                newTechEconomy = Math.Min(100, newTechEconomy * 2)
            End If
            If techPath_Intention = 3 Then
                newTechArtillery = Math.Min(100, newTechArtillery * 2)
            End If
        End If

        ' Floor of 20 on every eco target, which also lifts any target left at 0 by the branches
        ' above.
        If newEcoAmerican < 20 Then
            newEcoAmerican = 20
        End If
        If newEcoGerman < 20 Then
            newEcoGerman = 20
        End If
        If newEcoSoviet < 20 Then
            newEcoSoviet = 20
        End If

        ' All three eco paths at 0 means the path fields have never been set, so every path is
        ' seeded with defaults before the blend below.
        If pathEco_American = 0 And pathEco_Soviet = 0 And pathEco_German = 0 Then
            pathEco_American = 33
            pathEco_Soviet = 33
            pathEco_German = 33
            pathTech_Military = 33
            pathTech_Economy = 33
            pathTech_Artillery = 33
            pathWar_Offensive = 50
            pathWar_Defensive = 50
        End If
        ai.AddLog("PathEco_American = " & pathEco_American.ToString)
        ai.AddLog("PathEco_German = " & pathEco_German.ToString)
        ai.AddLog("PathEco_Soviet = " & pathEco_Soviet.ToString)
        ai.AddLog("PathTech_Military = " & pathTech_Military.ToString)
        ai.AddLog("PathTech_Economy = " & pathTech_Economy.ToString)
        ai.AddLog("PathTech_Artillery = " & pathTech_Artillery.ToString)
        ai.AddLog("PathWar_Offensive = " & pathWar_Offensive.ToString)
        ai.AddLog("PathWar_Defensive = " & pathWar_Defensive.ToString)
        ai.AddLog("")
        ' newEcoGerman is the German target.
        ' newTechMilitary, newTechEconomy and newTechArtillery are the Military, Economy
        ' and Artillery tech targets. This follows the smoothing lines below.
        ai.AddLog("NEW PathEco_American = " & newEcoAmerican.ToString)
        ai.AddLog("NEW PathEco_German = " & newEcoGerman.ToString)
        ai.AddLog("NEW PathEco_Soviet = " & newEcoSoviet.ToString)
        ai.AddLog("NEW PathTech_Military = " & newTechMilitary.ToString)
        ai.AddLog("NEW PathTech_Economy = " & newTechEconomy.ToString)
        ai.AddLog("NEW PathTech_Artillery = " & newTechArtillery.ToString)
        ai.AddLog("NEW PathWar_Offensive = " & offensiveIntention.ToString)
        ai.AddLog("NEW PathWar_Defensive = " & defensiveIntention.ToString)
        ai.AddLog("")
        ' Each path moves one sixth of the way toward its target, e.g. old 33 and target 70 give
        ' CInt((165 + 70) / 6) = 39, so sudden swings in the balance change behaviour only
        ' gradually.
        pathEco_American = CInt((pathEco_American * 5 + newEcoAmerican) / 6)
        pathEco_Soviet = CInt((pathEco_Soviet * 5 + newEcoSoviet) / 6)
        pathEco_German = CInt((pathEco_German * 5 + newEcoGerman) / 6)
        pathTech_Military = CInt((pathTech_Military * 5 + newTechMilitary) / 6)
        pathTech_Economy = CInt((pathTech_Economy * 5 + newTechEconomy) / 6)
        pathTech_Artillery = CInt((pathTech_Artillery * 5 + newTechArtillery) / 6)
        pathWar_Offensive = CInt((pathWar_Offensive * 5 + offensiveIntention) / 6)
        pathWar_Defensive = CInt((pathWar_Defensive * 5 + defensiveIntention) / 6)

        ai.AddLog("ADJUSTED PathEco_American = " & pathEco_American.ToString)
        ai.AddLog("ADJUSTED PathEco_German = " & pathEco_German.ToString)
        ai.AddLog("ADJUSTED PathEco_Soviet = " & pathEco_Soviet.ToString)
        ai.AddLog("ADJUSTED PathTech_Military = " & pathTech_Military.ToString)
        ai.AddLog("ADJUSTED PathTech_Economy = " & pathTech_Economy.ToString)
        ai.AddLog("ADJUSTED PathTech_Artillery = " & pathTech_Artillery.ToString)
        ai.AddLog("ADJUSTED PathWar_Offensive = " & pathWar_Offensive.ToString)
        ai.AddLog("ADJUSTED PathWar_Defensive = " & pathWar_Defensive.ToString)
        ai.AddLog("")

        ai.WriteLog(logCr)

    End Sub

    ''' <summary>
    ''' Returns Id = reinforcement library id and Weight = summed strength for units of enemy
    ''' regimes (forEnemy) or of this regime; with actuallyNonWeighted every subformation counts as
    ''' quantity times 1000 regardless of its stats or the regime weight.
    ''' </summary>
    Public Function GetWeightedReinfLists(ByVal forEnemy As Boolean, Optional ByVal actuallyNonWeighted As Boolean = False) As SimpleList
        Dim rList As New SimpleList
        Dim regimeList As New SimpleList
        Dim r As Integer
        Dim rN As Integer
        Dim p As Integer
        Dim regT As Integer
        Dim a As Integer
        Dim b As Integer
        Dim t As Integer
        Dim z As Integer
        Dim u As Integer
        Dim zone1 As Integer
        Dim zone2 As Integer
        ' Totals per reinforcement library id; ids from 0 to 999 fit, and only totals above 0
        ' reach the result.
        Dim reinfQty(999) As Integer
        Dim s1 As Integer
        Dim newz As Integer
        Dim fQty As Integer
        Dim tWeight As Integer
        Dim ruleapplies As Boolean
        Dim ruleapplies2 As Boolean
        Dim relClear As Integer
        Dim aiIntent As Integer
        Dim rRegime As Integer
        Dim relVal As Integer
        Dim notInBattleGroup As Boolean

        ' Same zone rebuild and hostility tests as SetPaths, but here each qualifying regime is
        ' turned into a weight out of 1000 rather than added to value totals.
        If forEnemy = True Then
            For rN = 0 To data.RegimeCounter
                If IsNothing(regimeZoneList(rN)) Then
                    regimeZoneList(rN) = New SimpleList
                End If
                If rN = data.Turn Then
                    regimeZoneList(rN) = New SimpleList
                    For r = 0 To data.StringListObj(slotZones).Length
                        zone1 = Val(data.StringListObj(slotZones).Data(r, 8)) 'Get the owning regime
                        zone2 = Val(data.StringListObj(slotZones).Data(r, 0)) 'Get the zone number
                        If zone1 = RegimeId Then
                            regimeZoneList(rN).Add(zone2, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next r
                End If
            Next rN
            ' The regime tests are repeated for each SHQ entry, so Add on regimeList is called
            ' once per entry for every qualifying regime.
            For b = 0 To ShqList.Counter
                For rN = 0 To data.RegimeCounter
                    If rN <> data.Turn Then
                        ruleapplies = False
                        ruleapplies2 = False
                        rRegime = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(rN).id, 1))
                        aiIntent = Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(rN).id, 2, "aiIntention", 3))
                        relVal = Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(rN).id, 2, "relation", 3))
                        relClear = Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(rN).id, 2, "dipClear", 3))
                        For r = 0 To regimeZoneList(data.Turn).Counter
                            For u = 0 To regimeZoneList(rN).Counter
                                zone1 = regimeZoneList(data.Turn).Id(r)  'Get the zone number
                                zone2 = regimeZoneList(rN).Id(u)  'Get the zone number
                                If DrawMod.TGame.EventRelatedObj.Helper_AreZonesNeighbour("SE_Data", zone1, zone2) = True Then
                                    ruleapplies2 = True
                                End If
                            Next u
                        Next r
                        If (rRegime = 1 Or (rRegime = 2 And relClear = 1) Or rRegime = 3) AndAlso data.RegimeObj(data.Turn).RegimeRel(rN) = 0 Then
                            ruleapplies = True
                        End If
                        If ruleapplies = False And rRegime < 4 Then
                            If aiIntent < 30 Or relVal < 20 Then
                                ruleapplies = True
                            End If
                        End If
                        ' Hostile neighbours get full weight 1000, which later divides back out so
                        ' their strength counts in full.
                        If ruleapplies = True And ruleapplies2 = True Then
                            regimeList.Add(rN, 1000, 0, 0, 0, 0, 0, True, False)
                        ElseIf ruleapplies2 = True And rRegime < 4 Then
                            'Reduce the values if the relation is not strictly hostile:
                            If relVal >= 66 Then
                                ' Less hostile neighbours get a weight of 100 to 800, lower for a
                                ' better relation; e.g. relation 40 gives 400, so their strength
                                ' counts at 40%.
                                zone1 = 100
                            ElseIf relVal >= 50 Then
                                zone1 = 200
                            ElseIf relVal >= 35 Then
                                zone1 = 400
                            ElseIf relVal >= 26 Then
                                zone1 = 600
                            Else
                                zone1 = 800
                            End If
                            regimeList.Add(rN, zone1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                Next rN
            Next b
        End If
        ' For own units the only entry is the current turn's regime at full weight.
        If forEnemy = False Then
            regimeList.Add(data.Turn, 1000, 0, 0, 0, 0, 0, True, False)
        End If

        'Calculate the weighted unit combat values:
        For p = 0 To regimeList.Counter
            regT = regimeList.Id(p)
            For a = 0 To data.UnitCounter
                ' Only units whose PreDef is -1 and whose Regime matches the listed regime are
                ' counted.
                If data.UnitObj(a).PreDef = -1 And data.UnitObj(a).Regime = regT Then
                    notInBattleGroup = True
                    ' Units whose historical record has a BattleGroup above 0 are left out of the
                    ' totals.
                    If data.HistoricalUnitObj(data.UnitObj(a).Historical).BattleGroup > 0 Then
                        notInBattleGroup = False
                    End If
                    If notInBattleGroup = True Then
                        For z = 0 To data.UnitObj(a).SFCount
                            s1 = data.UnitObj(a).SFList(z)
                            t = data.SFObj(s1).Type
                            fQty = data.SFObj(s1).Qty
                            ' Non-weighted mode fixes tWeight at 1000, so the total is 1000 per
                            ' subformation unit and the regime weight is not applied.
                            If actuallyNonWeighted = True Then
                                tWeight = 1000
                                If data.SFTypeObj(t).ReinforcementType > -1 Then
                                    newz = data.ReinfLibId(data.SFTypeObj(t).ReinforcementType).id
                                    If newz > -1 Then
                                        reinfQty(newz) += fQty * tWeight
                                    End If
                                End If
                            Else
                                ' Strength formula depends on the type: ArtRange first, then
                                ' AARange, then Theater 2, then the ground formula; each combines
                                ' SFTypeVar stats, and the air and ground forms multiply by CInt
                                ' of the square root of SFTypeVar(34).
                                If data.SFTypeObj(t).ArtRange > 0 Then
                                    tWeight = data.SFTypeObj(t).SFTypeVar(30) * 160 * data.SFTypeObj(t).Attacks
                                ElseIf data.SFTypeObj(t).AARange > 0 Then
                                    tWeight = data.SFTypeObj(t).SFTypeVar(34) * 10
                                    tWeight += data.SFTypeObj(t).SFTypeVar(14) * 80
                                    tWeight += data.SFTypeObj(t).SFTypeVar(21) * 80
                                ElseIf data.SFTypeObj(t).Theater = 2 Then
                                    'TAC AIR
                                    tWeight = data.SFTypeObj(t).SFTypeVar(34) * 10
                                    tWeight += CInt((data.SFTypeObj(t).SFTypeVar(30) + data.SFTypeObj(t).SFTypeVar(32)) / 2) * CInt(Math.Sqrt(data.SFTypeObj(t).SFTypeVar(34)))
                                    tWeight += CInt((data.SFTypeObj(t).SFTypeVar(14) + data.SFTypeObj(t).SFTypeVar(21)) / 2) * CInt(Math.Sqrt(data.SFTypeObj(t).SFTypeVar(34)))
                                Else
                                    'Ground attack:
                                    tWeight = CInt((data.SFTypeObj(t).SFTypeVar(30) + data.SFTypeObj(t).SFTypeVar(31)) / 2) * CInt(Math.Sqrt(data.SFTypeObj(t).SFTypeVar(34)))
                                    tWeight += CInt((data.SFTypeObj(t).SFTypeVar(32) + data.SFTypeObj(t).SFTypeVar(33)) / 2) * CInt(Math.Sqrt(data.SFTypeObj(t).SFTypeVar(34)))
                                End If
                                ' Worked example for ground: vars 30/31 = 10/20 give 15, var 34 =
                                ' 16 gives root 4, so 60; vars 32/33 = 6/10 give 8*4 = 32, total
                                ' 92; EndCombatRound 5 halves it to 46.
                                If data.SFTypeObj(t).EndCombatRound > 0 Then
                                    tWeight = CInt(tWeight * (data.SFTypeObj(t).EndCombatRound / 10))
                                End If
                                ' Kill chance counts fully and retreat chance at half: continuing
                                ' the example, KillPercent 50 gives 23 and RetreatPercent 40 gives
                                ' CInt(9.2) = 9, so tWeight is 32.
                                tWeight = CInt(tWeight * data.SFTypeObj(t).KillPercent / 100) + CInt(tWeight * data.SFTypeObj(t).RetreatPercent / 200)
                                ' Types without a reinforcement type (-1) or whose library id is
                                ' -1 add nothing; e.g. quantity 10, tWeight 32, regime weight 400
                                ' add 10*32*400/1000 = 128.
                                If data.SFTypeObj(t).ReinforcementType > -1 Then
                                    newz = data.ReinfLibId(data.SFTypeObj(t).ReinforcementType).id
                                    If newz > -1 Then
                                        reinfQty(newz) += CInt((fQty * tWeight * regimeList.Weight(p)) / 1000)
                                    End If
                                End If
                            End If
                        Next z
                    End If
                End If
            Next a
        Next p
        ' Converts the fixed array into a sparse list holding only reinforcement ids with a
        ' positive total.
        For z = 0 To 999
            If reinfQty(z) > 0 Then
                rList.Add(z, reinfQty(z), 0, 0, 0, 0, 0, True, False)
            End If
        Next z
        Return rList
    End Function

    ''' <summary>
    ''' Rebuilds OobRatingList and the AI log; the combat ratios and normalised costs computed first
    ''' are both needed by the OOB scoring loop at the end.
    ''' </summary>
    Public Sub SetOOBratingList()
        Dim logCr As String = "0002b_AI_SetOOBratingList"
        Dim qty As Long
        Dim ratio As Single
        Dim prodRatio() As Single
        Dim combatRatio(,) As Single
        Dim combatTotQty() As Single
        Dim oID As Integer
        ai.ClearLog()
        ai.AddLog("")
        ai.AddLog(logCr)
        ai.AddLog("")
        OobRatingList = New SimpleList
        Dim sfTypeQty(,) As Integer
        Dim tName As String

        Dim id1 As Integer
        Dim id2 As Integer
        Dim id3 As Integer
        Dim id4 As Integer
        Dim id5 As Integer
        Dim i As Integer
        Dim t As Integer
        Dim fType As Integer
        Dim fQty As Integer
        Dim a As Integer
        Dim regId As Integer
        Dim oobId As Integer

        Dim ratingsList As SimpleList

        Dim listBestSfTypes As SimpleList
        Dim listRegNoExprReinf() As Integer
        Dim bestCombat As Boolean
        Dim bestProd As Boolean
        Dim bestModel As Boolean
        Dim approved As Boolean

        ' Column 0 counts subformation quantity per type for the current turn's regime and column
        ' 1 for every other regime.
        ReDim sfTypeQty(data.SFTypeCounter, 2)
        For a = 0 To data.UnitCounter
            If data.UnitObj(a).PreDef = -1 Then
                For t = 0 To data.UnitObj(a).SFCount
                    id1 = data.UnitObj(a).SFList(t)
                    fType = data.SFObj(id1).Type
                    fQty = data.SFObj(id1).Qty
                    If data.UnitObj(a).Regime = data.Turn And data.UnitObj(a).PreDef = -1 Then
                        sfTypeQty(fType, 0) += fQty
                    ElseIf data.UnitObj(a).PreDef = -1 Then
                        regId = data.UnitObj(a).Regime
                        sfTypeQty(fType, 1) += fQty
                    End If
                Next t
            End If
        Next a
        ReDim combatRatio(data.SFTypeCounter, 2)
        ReDim combatTotQty(data.SFTypeCounter)
        ReDim prodRatio(data.SFTypeCounter)
        ' Only types with a model id in SFTypeVar(81) get a combat ratio; all others keep 0.
        For fType = 0 To data.SFTypeCounter
            If data.SFTypeObj(fType).SFTypeVar(81) > 0 Then
                qty = 0
                For i = 0 To data.SFTypeCounter
                    If sfTypeQty(i, 1) > 0 Then
                        ' A type is rated only against other regimes' types it has AttackPower
                        ' against, weighted by their quantity.
                        If data.SFTypeObj(fType).AttackPower(data.SFTypeObj(i).UnitGroup) > 0 Then
                            qty += sfTypeQty(i, 1)
                            ' Backbench artillery uses only its own attack ratio, while other
                            ' types average their attack ratio with the inverse of the target's
                            ' ratio against them, e.g. 2 and 1/0.5 give 2.
                            If data.SFTypeObj(fType).BackBench = True And data.SFTypeObj(fType).ArtRange > 0 Then
                                combatRatio(fType, 0) += ai.combatMatrix(fType, i) * sfTypeQty(i, 1)
                            Else
                                combatRatio(fType, 0) += ((ai.combatMatrix(fType, i)) + (1 / ai.combatMatrix(i, fType))) / 2 * sfTypeQty(i, 1)
                            End If
                            combatTotQty(fType) = combatTotQty(fType) + ((1 / ai.combatMatrix(i, fType)) * sfTypeQty(i, 1))
                        End If
                    End If
                Next i
                ' With no attackable enemy quantity the ratios fall back to 0.25 instead of
                ' dividing by zero.
                If qty > 0 Then
                    combatRatio(fType, 0) = combatRatio(fType, 0) / qty
                    combatTotQty(fType) = combatTotQty(fType) / qty
                Else
                    combatRatio(fType, 0) = 0.25
                    combatTotQty(fType) = 0.25
                End If
                ' Backbench types have their combat ratio doubled after averaging.
                If data.SFTypeObj(fType).BackBench = True Then
                    combatRatio(fType, 0) = combatRatio(fType, 0) * 2
                End If
            End If
        Next fType
        ' Production cost score per type, left at 0 for types this regime does not produce, and 0
        ' entries are skipped by the normalisation below.
        ReDim listRegNoExprReinf(data.SFTypeCounter + 10)
        For t = 0 To data.SFTypeCounter
            If data.SFTypeObj(t).SFTypeVar(81) > 0 Then
                ' A type counts as produced when the regime model table has a row matching its
                ' SFTypeVar(81) and RegimeId.
                If data.StringListObj(slotRegimeModels).FindRow2(0, data.SFTypeObj(t).SFTypeVar(81), 2, RegimeId) > -1 Then
                    'Only include if the regime actually produces this sftype:
                    i = DrawMod.TGame.HandyFunctionsObj.GetSFTypeProdCostScore(t)
                    listRegNoExprReinf(t) = i
                End If
            End If
        Next t

        ai.AddLog("")
        ai.AddLog("WEIGHTED PROD COSTS FOR SFTYPES:")
        ' Per reinforcement type the average production cost of produced types is mapped to 1000,
        ' so costs compare within a reinforcement type rather than across them.
        For oID = 0 To data.ReinfCounter
            id1 = 0
            id2 = 0
            For fType = 0 To data.SFTypeCounter
                If listRegNoExprReinf(fType) > 0 Then
                    If data.SFTypeObj(fType).ReinforcementType = oID Then
                        id1 = id1 + listRegNoExprReinf(fType)
                        id2 += 1
                    End If
                End If
            Next fType
            If id2 > 0 Then
                ai.AddLog("")
                ai.AddLog("ReinfType " & data.ReinfName(oID) & " weighted prod costs:")
                ' Only positive scores were summed, so the average is at least 1 and the ratio
                ' below is finite.
                id1 = CInt(id1 / id2)
                ratio = 1000 / id1
                For fType = 0 To data.SFTypeCounter
                    If listRegNoExprReinf(fType) > 0 Then
                        If data.SFTypeObj(fType).ReinforcementType = oID Then
                            ' Worked example: costs 50 and 150 average 100, ratio 10 gives 500 and
                            ' 1500.
                            listRegNoExprReinf(fType) = CInt(listRegNoExprReinf(fType) * ratio)
                            ' Values above 1000 are compressed in stages, each applied to the
                            ' already-compressed value; 1500 becomes 1000 + 500/1.4 = 1357, which
                            ' then passes no further threshold.
                            If listRegNoExprReinf(fType) > 1000 Then
                                listRegNoExprReinf(fType) = 1000 + CInt((listRegNoExprReinf(fType) - 1000) / 1.4)
                            End If
                            If listRegNoExprReinf(fType) > 1500 Then
                                listRegNoExprReinf(fType) = 1500 + CInt((listRegNoExprReinf(fType) - 1500) / 1.7)
                            End If
                            If listRegNoExprReinf(fType) > 2000 Then
                                listRegNoExprReinf(fType) = 2000 + CInt((listRegNoExprReinf(fType) - 2000) / 2)
                            End If
                            If listRegNoExprReinf(fType) > 2500 Then
                                listRegNoExprReinf(fType) = 2500 + CInt((listRegNoExprReinf(fType) - 2500) / 2.5)
                            End If
                            If listRegNoExprReinf(fType) > 3000 Then
                                listRegNoExprReinf(fType) = 3000 + CInt((listRegNoExprReinf(fType) - 3000) / 3)
                            End If
                            If listRegNoExprReinf(fType) > 4000 Then
                                listRegNoExprReinf(fType) = 4000 + CInt((listRegNoExprReinf(fType) - 4000) / 4)
                            End If
                            If listRegNoExprReinf(fType) > 5000 Then
                                listRegNoExprReinf(fType) = 5000 + CInt((listRegNoExprReinf(fType) - 5000) / 6)
                            End If
                            ' regId is reused here only to log the model quality from column 9 of
                            ' the regime model row.
                            regId = Val(data.StringListObj(slotRegimeModels).GetData2(0, data.SFTypeObj(fType).SFTypeVar(81), 2, RegimeId, 9))
                            ai.AddLog("* " & data.SFTypeObj(fType).Name & "(Quality=" & regId.ToString & ", Combat=" & combatRatio(fType, 0).ToString & ") = " & listRegNoExprReinf(fType).ToString)
                        End If
                    End If
                Next fType
            End If
        Next oID

        ai.AddLog("")
        ai.AddLog("OOB RATINGS:")
        ai.AddLog("")
        ratingsList = New SimpleList

        ' Only rows owned by this regime with column 4 at least 1 are rated.
        For oobId = 0 To data.StringListObj(slotRegimeOobs).Length
            oID = Val(data.StringListObj(slotRegimeOobs).Data(oobId, 0))
            tName = data.StringListObj(slotOobTypes).GetData(0, oID, 1)
            regId = Val(data.StringListObj(slotRegimeOobs).Data(oobId, 1))
            a = Val(data.StringListObj(slotRegimeOobs).Data(oobId, 4))
            If regId = RegimeId And a >= 1 Then
                ' Tries quality tiers 5 down to 2, each with looser filters: 5 needs all flags and
                ' approval, 4 drops approval, 3 drops best model, and 2 keeps only best combat.
                For i = 5 To 2 Step -1
                    If i = 5 Then
                        bestCombat = True
                        bestProd = True
                        bestModel = True
                        approved = True
                    End If
                    If i = 4 Then
                        bestCombat = True
                        bestProd = True
                        bestModel = True
                        approved = False
                    End If
                    If i = 3 Then
                        bestCombat = True
                        bestProd = True
                        bestModel = False
                        approved = False
                    End If
                    If i = 2 Then
                        bestCombat = True
                        bestProd = False
                        bestModel = False
                        approved = False
                    End If
                    ' Fetches the OOB type's reinforcement list and picks matching SF types under
                    ' the current tier's filters; an empty result skips this tier.
                    ratingsList = DrawMod.TGame.EventRelatedObj.Helper_GetReinfListForOob(oID, -1)
                    listBestSfTypes = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(ratingsList, bestCombat, bestProd, bestModel, approved, RegimeId, False, True, Nothing, False)
                    If listBestSfTypes.Counter > -1 Then
                        id1 = 0
                        id2 = 0
                        id3 = 0
                        id4 = 0
                        id5 = 0
                        ' Sums the returned weights, weight times combat ratio times 1000, and
                        ' weight times 1,000,000 over the normalised cost, so cheaper types raise
                        ' id4.
                        For t = 0 To listBestSfTypes.Counter
                            id1 = id1 + listBestSfTypes.Weight(t)
                            id2 = id2 + CInt(listBestSfTypes.Weight(t) * combatRatio(listBestSfTypes.Id(t), 0) * 1000)
                            id3 = id3 + listBestSfTypes.Weight(t)
                            id4 = id4 + CInt(listBestSfTypes.Weight(t) * 1000000 / listRegNoExprReinf(listBestSfTypes.Id(t)))
                        Next t
                        ' Worked example: one type of weight 2, combat ratio 1.5 and cost 1357
                        ' gives id2 = 1500 and id4 = CInt(2000000/1357) / 2 = 737, so the score is
                        ' CInt(1105.5) = 1106.
                        If id1 > 0 And id3 > 0 Then
                            id2 = CInt(id2 / id1)
                            id4 = CInt(id4 / id3)
                            id5 = CInt((id2 * id4) / 1000)
                            ' One entry per tier that yields types, so an OOB type can appear up
                            ' to four times; the weight stored is the combat rating, while the
                            ' score combining it with cost is only logged.
                            OobRatingList.Add(oID, id2, i, 0, 0, 0, 0, False, False)
                            ai.AddLog("#" & oID.ToString & " : " & tName & ", Qual=" & i.ToString & ". CombatRatio = " & id2.ToString & " ProdCost = " & id4.ToString & ". SCORE = " & id5.ToString)
                        End If
                    End If
                Next i
            End If
        Next oobId
        ai.WriteLog(logCr)
    End Sub

End Class
