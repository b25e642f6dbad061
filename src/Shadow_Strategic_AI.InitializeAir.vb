' Sets the current AI regime's air policy for the turn and adjusts its air infrastructure to
' match. InitializeAir rates how economical air-based, rocket-based and thopter-based models are.
' It stores those ratings under regime keys in the first round and reads them back afterwards. It
' then weighs enemy air and economy against our own to set the Air_* fields, the cover/support
' split and the flak share, and reads loss and kill shares from model statistics. Last, it raises
' or lowers asset family 551 near our air units and rebalances air HQs under each SHQ, using
' per-SHQ and per-regime tallies held in class fields (friendlyAir, enemyAir, enemyHexes, ShqList)
' that this method does not fill.
Partial Public Class Shadow_Strategic_AI

    Public Sub InitializeAir()

        ' This label heads the log and names the log when WriteLog runs at the end.
        Dim loggingSub As String = "8602_AI_InitializeAir"

        ' Only designer values of 90 or more can set descend. The Random is seeded from the game
        ' ID and the regime ID, so the same game and regime always give the same 40% roll. When
        ' descend is set, the enemy-threat rerating further down is skipped unless the regime ends
        ' up flak-only.
        Dim descend As Boolean = False
        If CInt(Val(data.Designer)) >= 90 Then
            Dim rndDescend As New Random(CInt(data.GameID / 1000) * data.RegimeObj(data.Turn).id)
            If rndDescend.Next(0, 100) < 40 Then
                descend = True
            End If
        End If

        ' These fields are reset to the "no air" state before the early exit below, so a game with
        ' air disabled always leaves Air_None True, zero percentages and SE1_USEFLAK False.
        Air_Yes = False
        Air_JustFlak = False
        Air_None = True

        Air_Economical_AirBased = 0
        Air_Economical_RocketBased = 0
        Air_Economical_ThopterBased = 0

        Air_Aircraft_AsPercentage_Of_Land = 0

        Air_Flak_AsPercentage_Of_Land = 0

        OurLossDueToAir = 0
        OurLossDueToTank = 0

        OurKillDueToAir = 0
        OurKillDueToTank = 0

        ai.SE1_USEFLAK = False

        ' Returning here also skips ClearLog and WriteLog, so no log is produced when air is
        ' disabled.
        If DrawMod.TGame.EventRelatedObj.Helper_AirEnabled() = False Then Exit Sub

        ai.ClearLog()
        ai.AddLog("")
        ai.AddLog(loggingSub)
        ai.AddLog("")

        Dim atWar As Integer
        Dim tempId As Integer
        Dim tempKey2 As Integer
        Dim stackNr As Integer
        Dim tempDoes As Integer
        Dim tempType As Integer
        Dim zoneNr As Integer
        Dim asOwner As Integer
        Dim asLocation As Integer
        Dim ownZoneLoc As Integer
        Dim assetID As Integer
        Dim assetX As Integer
        Dim assetY As Integer
        Dim unitnr As Integer

        Dim airCostPower As Integer
        Dim airCostSpeed As Integer
        Dim okAirPower As Boolean
        Dim okRocketPower As Boolean
        Dim sList As SimpleList
        Dim stringList As Integer

        ' The ratings are computed only in round 0 or 1 and saved under regime keys. Later rounds
        ' reload the saved numbers, which keeps the ratings fixed for the rest of the game.
        If ai.game.Data.Round <= 1 Then

            stringList = ai.game.HandyFunctionsObj.GetStringListByID(ai.game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))

            ' These are two values from the stringlist found through CheckStringlistID. They are
            ' compared further down to pick the thopter rating.
            airCostPower = CInt(Val(ai.game.Data.StringListObj(stringList).GetData(0, 17, 2)))
            airCostSpeed = CInt(Val(ai.game.Data.StringListObj(stringList).GetData(0, 21, 2)))

            okAirPower = True
            okRocketPower = True

            ' The same model query is tried with the tenth argument at 4, then 8, then 12,
            ' stopping at the first query whose result has Weight(0) below 1. A failure at 4 gives
            ' a rating of 0, and each further level that succeeds adds 50. For example, success at
            ' 4 and 8 but failure at 12 gives 100.
            sList = ai.game.EventRelatedObj.Helper_GetViableNewAirModel(102, RegimeId, 282, 303, 405, 427, 501, 0, 0, 4, False, False)
            If sList.Weight(0) < 1 Then
                okAirPower = False
                Air_Economical_AirBased = 0
            Else
                sList = ai.game.EventRelatedObj.Helper_GetViableNewAirModel(102, RegimeId, 282, 303, 405, 427, 501, 0, 0, 8, False, False)
                If sList.Weight(0) < 1 Then
                    okAirPower = True
                    Air_Economical_AirBased = 50
                Else
                    sList = ai.game.EventRelatedObj.Helper_GetViableNewAirModel(102, RegimeId, 282, 303, 405, 427, 501, 0, 0, 12, False, False)
                    If sList.Weight(0) < 1 Then
                        okAirPower = True
                        Air_Economical_AirBased = 100
                    Else
                        okAirPower = True
                        Air_Economical_AirBased = 150
                    End If
                End If
            End If

            ' This is the same 4/8/12 ladder as above, using the second set of model arguments,
            ' and it produces the rocket rating.
            sList = ai.game.EventRelatedObj.Helper_GetViableNewAirModel(102, RegimeId, 282, 373, 401, 429, 501, 0, 0, 4, False, False)
            If sList.Weight(0) < 1 Then
                okRocketPower = False
                Air_Economical_RocketBased = 0
            Else
                sList = ai.game.EventRelatedObj.Helper_GetViableNewAirModel(102, RegimeId, 282, 373, 401, 429, 501, 0, 0, 8, False, False)
                If sList.Weight(0) < 1 Then
                    okRocketPower = True
                    Air_Economical_RocketBased = 50
                Else
                    sList = ai.game.EventRelatedObj.Helper_GetViableNewAirModel(102, RegimeId, 282, 373, 401, 429, 501, 0, 0, 12, False, False)
                    If sList.Weight(0) < 1 Then
                        okRocketPower = True
                        Air_Economical_RocketBased = 100
                    Else
                        okRocketPower = True
                        Air_Economical_RocketBased = 150
                    End If
                End If
            End If

            ' Thopters are rated only when the air rating is 100 or more. For example, with
            ' airCostPower 10 and airCostSpeed 140: 10 × 1.3 = 13 is below 140 / 10 = 14, so the
            ' rating is 200. With airCostSpeed 120 the 1.15 test gives 11.5 < 12, so the rating is
            ' 150.
            If Air_Economical_AirBased >= 100 Then
                If airCostPower * 1.3 < airCostSpeed / 10 Then
                    Air_Economical_ThopterBased = 200
                ElseIf airCostPower * 1.15 < airCostSpeed / 10 Then
                    Air_Economical_ThopterBased = 150
                Else
                    Air_Economical_ThopterBased = 100
                End If
            Else
                Air_Economical_ThopterBased = 0
            End If

            ' The final True argument is passed on every write, so each first-round run stores the
            ' three ratings under this regime's ID for the reload branch to read.
            ai.game.Data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "AI_Economical_Air", 2, Air_Economical_AirBased, True)
            ai.game.Data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "AI_Economical_Rocket", 2, Air_Economical_RocketBased, True)
            ai.game.Data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "AI_Economical_Thopter", 2, Air_Economical_ThopterBased, True)

        Else

            Air_Economical_AirBased = CInt(Val(ai.game.Data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "AI_Economical_Air", 2)))
            Air_Economical_RocketBased = CInt(Val(ai.game.Data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "AI_Economical_Rocket", 2)))
            Air_Economical_ThopterBased = CInt(Val(ai.game.Data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "AI_Economical_Thopter", 2)))

        End If

        ai.AddLog("")
        ai.AddLog("ECONOMICAL RATINGS:")

        ai.AddLog("Air-based (propellor/heli) : " & Air_Economical_AirBased.ToString)
        ai.AddLog("Rocket-based: " & Air_Economical_RocketBased.ToString)
        ai.AddLog("Thopter-based : " & Air_Economical_ThopterBased.ToString)

        ai.AddLog("")

        Dim enemyAirWeightedAverage As Integer = 0
        Dim enemyEconValWeightedAverage As Integer = 0
        Dim enemyWeight As Integer = 0

        Dim ourAirHighest As Integer = 0
        Dim ourEconValHighest As Integer = 0

        ' ourAirHighest and ourEconValHighest are sums over every SHQ entry, not maxima. Adding 5
        ' afterwards means the later threat thresholds never start from zero.
        For r = 0 To ShqList.Counter

            ourAirHighest = ourAirHighest + friendlyAir(r)
            ourEconValHighest = ourEconValHighest + friendlyEconomicValue(r)

        Next

        ourAirHighest = ourAirHighest + 5

        Dim maxEnemyHexes As Integer = 0

        ' The loop starts at regime index 2 and skips our own turn regime. A regime counts as an
        ' enemy only when column 1 of its slotRegimes row reads 1.
        For q = 2 To data.RegimeCounter
            If q <> data.Turn Then
                atWar = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(q).id, 1)))
                If atWar = 1 Then
                    If enemyHexes(q) > maxEnemyHexes Then maxEnemyHexes = enemyHexes(q)
                End If
            End If
        Next

        ' Adding 3 keeps the divisor in the pct formula at 3 or more, even when no enemy holds any
        ' hexes.
        maxEnemyHexes = maxEnemyHexes + 3


        Dim enemyAirHighestTemp As Integer = 0

        For q = 2 To data.RegimeCounter

            If q <> data.Turn Then

                Dim enAir As Integer = 0
                Dim enEco As Integer = 0

                atWar = CInt(Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(q).id, 1)))
                If atWar = 1 Then

                    For r = 0 To ShqList.Counter
                        enAir = enAir + enemyAir(r, q)
                    Next

                    enEco = enEco + enemyAllEco(q)

                    ' The weight multiplier depends on two things. A nonzero RegimeRel gives 50
                    ' for a human regime and 10 for an AI regime. A zero RegimeRel gives 100 for a
                    ' human regime and 50 for an AI regime.
                    Dim loyalMod As Integer = 100

                    If Not data.RegimeObj(q).RegimeRel(data.Turn) = 0 Then
                        If data.RegimeObj(q).AI = False Then
                            loyalMod = 50
                        Else
                            loyalMod = 10
                        End If
                    Else
                        If data.RegimeObj(q).AI = False Then
                            loyalMod = 100
                        Else
                            loyalMod = 50
                        End If
                    End If

                    ' The weight scales with the enemy's hex share relative to the largest enemy.
                    ' For example, with loyalMod 100, an enemy with 47 hexes and a largest enemy
                    ' with 97 hexes (97 + 3 = 100): 100 × 50 / 100 = 50. The largest enemy gets
                    ' close to the full loyalMod.
                    Dim pct As Integer = CInt((loyalMod * (enemyHexes(q) + 3)) / maxEnemyHexes)

                    If pct > 0 Then

                        ' enemyAirHighestTemp records the strongest single enemy air total among
                        ' enemies with a positive weight. It is blended with the weighted average
                        ' further down.
                        If enAir > enemyAirHighestTemp Then enemyAirHighestTemp = enAir

                        enemyAirWeightedAverage = enemyAirWeightedAverage + (enAir * pct)
                        enemyEconValWeightedAverage = enemyEconValWeightedAverage + (enEco * pct)
                        enemyWeight = enemyWeight + pct

                    End If

                End If

            End If

        Next

        ' The weighted sums become averages only when some enemy had a positive weight. Otherwise
        ' both stay 0.
        If enemyWeight > 0 Then

            enemyAirWeightedAverage = CInt(enemyAirWeightedAverage / enemyWeight)
            enemyEconValWeightedAverage = CInt(enemyEconValWeightedAverage / enemyWeight)

        End If

        Dim miningHexCount As Integer = 0
        Dim tempAir As Integer = 0
        Dim tempKey As Integer = 0

        Dim heldHexCount As Integer = 0
        Dim ourHexCount As Integer = 0



        ' tempId and tempKey hold the hex library-variable indices for mining type and mining
        ' reserve. Both variables are reused for unrelated purposes later in the method.
        tempId = data.FindLibVar("miningType", "SE_Data")
        tempKey = data.FindLibVar("miningReserve", "SE_Data")

        'NEEDS TO ALWAYS BE DONE

        For x = 0 To data.MapObj(0).MapWidth
            For y = 0 To data.MapObj(0).MapHeight
                ' heldHexCount counts hexes held by any regime, and ourHexCount counts ours. miningHexCount
                ' counts mining hexes and tempAir counts our mining hexes.
                If data.MapObj(0).hexobj(x, y).Regime > -1 Then heldHexCount += 1
                If data.MapObj(0).hexobj(x, y).Regime = data.Turn Then ourHexCount += 1
                Dim tempMining As Integer = data.MapObj(0).hexobj(x, y).GetHexLibVarValue(tempId)
                Dim tempAir2 As Integer = data.MapObj(0).hexobj(x, y).GetHexLibVarValue(tempKey)
                If tempMining = 1 Then
                    miningHexCount = miningHexCount + 1
                    If data.MapObj(0).hexobj(x, y).Regime = data.Turn Then
                        tempAir = tempAir + 1
                    End If
                End If
            Next
        Next

        Dim miningHexPct As Single = 0

        If heldHexCount > 0 Then
            ' The result is a percentage of held hexes in the range 0 to 100. For example, 2
            ' mining hexes out of 400 held hexes gives 0.5.
            miningHexPct = CSng((100 * miningHexCount) / heldHexCount)
        End If

        Dim ourMiningHexPct As Single = 0

        If ourHexCount > 0 Then
            ourMiningHexPct = CSng((100 * tempAir) / ourHexCount)
        End If


        'AIRCRAFT NULL IF NO viable aircraft's around

        Dim totalTech As Integer = CInt(Val(ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 350, 1, RegimeId, 2)))
        Dim totalTech2 As Integer = CInt(Val(ai.game.Data.StringListObj(slotRegimeTech).GetData2(0, 356, 1, RegimeId, 2)))

        ' The chain is checked in order: air-based with enough tech gives 12% aircraft, then
        ' rocket-based with enough tech gives 9%. Any remaining nonzero rating makes the regime
        ' flak-only, with flak at 2 + max rating / 15. For example, a rating of 150 gives 2 + 10 =
        ' 12.
        If Air_Economical_AirBased > 0 And totalTech >= 100 Then
            Air_Yes = True
            Air_JustFlak = False
            Air_None = False
            Air_Aircraft_AsPercentage_Of_Land = 12
            Air_Flak_AsPercentage_Of_Land = 4
        ElseIf Air_Economical_RocketBased > 0 And totalTech2 >= 100 Then
            Air_Yes = True
            Air_JustFlak = False
            Air_None = False
            Air_Aircraft_AsPercentage_Of_Land = 9
            Air_Flak_AsPercentage_Of_Land = 4
        ElseIf Air_Economical_RocketBased > 0 Or Air_Economical_AirBased > 0 Then
            Air_Yes = True
            Air_JustFlak = True
            Air_None = False
            Air_Aircraft_AsPercentage_Of_Land = 0
            Air_Flak_AsPercentage_Of_Land = 2 + CInt(Math.Max(Air_Economical_AirBased, Air_Economical_RocketBased) / 15)
        Else
            Air_Yes = False
            Air_JustFlak = False
            Air_None = True
            Air_Aircraft_AsPercentage_Of_Land = 0
            Air_Flak_AsPercentage_Of_Land = 0
        End If

        ' The enemy air estimate becomes the mean of the weighted average and the strongest single
        ' enemy. For example, an average of 40 and a highest of 100 give 70.
        enemyAirWeightedAverage = CInt((enemyAirWeightedAverage + enemyAirHighestTemp) / 2)

        'adjust

        If data.Round < 10 Then
            ' Enemy estimates are scaled down in early rounds. Round 15, for example, multiplies
            ' economy by 0.65 and air by 0.4. From round 40 on the values are left unchanged.
            enemyEconValWeightedAverage = CInt(enemyEconValWeightedAverage * 0.5)
            enemyAirWeightedAverage = CInt(enemyAirWeightedAverage * 0.2)
        ElseIf data.Round < 20 Then
            enemyEconValWeightedAverage = CInt(enemyEconValWeightedAverage * 0.65)
            enemyAirWeightedAverage = CInt(enemyAirWeightedAverage * 0.4)
        ElseIf data.Round < 30 Then
            enemyEconValWeightedAverage = CInt(enemyEconValWeightedAverage * 0.8)
            enemyAirWeightedAverage = CInt(enemyAirWeightedAverage * 0.6)
        ElseIf data.Round < 40 Then
            enemyEconValWeightedAverage = CInt(enemyEconValWeightedAverage * 0.9)
            enemyAirWeightedAverage = CInt(enemyAirWeightedAverage * 0.8)
        End If

        ' Each band requires enemy air above a margin over our air and, for the top three bands,
        ' enemy economy above a multiple of ours. For example, with ourAirHighest 10, enemy air 90
        ' > 30 + 50 and economy above three times ours gives the top band. That band sets Air_Yes
        ' False, Air_JustFlak and Air_None True, flak at least 10 and no aircraft. The band that
        ' compares against ourAirHighest × 1 leaves every value unchanged.
        If descend = False Or Air_JustFlak = True Then

            If enemyAirWeightedAverage > 30 + (ourAirHighest * 5) And enemyEconValWeightedAverage > (ourEconValHighest * 3) Then
                Air_Yes = False
                Air_JustFlak = True
                Air_None = True
                Air_Flak_AsPercentage_Of_Land = Math.Max(10, Air_Flak_AsPercentage_Of_Land)
                Air_Aircraft_AsPercentage_Of_Land = 0
            ElseIf enemyAirWeightedAverage > 20 + (ourAirHighest * 2) And enemyEconValWeightedAverage > (ourEconValHighest * 2) Then
                Air_Yes = False
                Air_JustFlak = True
                Air_Flak_AsPercentage_Of_Land = Math.Max(8, Air_Flak_AsPercentage_Of_Land)
                Air_Aircraft_AsPercentage_Of_Land = 0
            ElseIf enemyAirWeightedAverage > 10 + (ourAirHighest * 1.75) And enemyEconValWeightedAverage > (ourEconValHighest * 1.5) Then
                Air_JustFlak = False
                Air_Flak_AsPercentage_Of_Land = Math.Max(6, Air_Flak_AsPercentage_Of_Land)
            ElseIf enemyAirWeightedAverage > (ourAirHighest * 1) And enemyEconValWeightedAverage > (ourEconValHighest * 1) Then
            ElseIf enemyAirWeightedAverage > (ourAirHighest * 0.5) Then
                ' The three lowest bands overwrite the flak share with a fixed value instead of
                ' taking a maximum.
                Air_Flak_AsPercentage_Of_Land = 4
            ElseIf enemyAirWeightedAverage = 0 Then
                Air_Flak_AsPercentage_Of_Land = 3
            Else
                Air_Flak_AsPercentage_Of_Land = 2
            End If

        End If

        ' Whichever mining share is larger, the whole map's or our own, drives the scaling below.
        If ourMiningHexPct > miningHexPct Then miningHexPct = ourMiningHexPct


        'reduce by raiding tendency

        If miningHexPct > 0.8 Then
            ' The comparisons are made directly on the percentage value. For example, 12% aircraft
            ' with a mining share above 0.8 becomes CInt(15.6) = 16. A share of 0.05 or less cuts
            ' the aircraft share by 20%.
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 1.3)
        ElseIf miningHexPct > 0.5 Then
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 1.2)
        ElseIf miningHexPct > 0.3 Then
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 1.1)
        ElseIf miningHexPct > 0.1 Then
            Air_Aircraft_AsPercentage_Of_Land = Air_Aircraft_AsPercentage_Of_Land * 1
        ElseIf miningHexPct > 0.05 Then
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 0.9)
        Else
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 0.8)
        End If


        'missing factor = allowable aircraft

        If Air_Aircraft_AsPercentage_Of_Land > 16 Then
            ' A share above 9 is doubled and a share from 6 to 9 is multiplied by 1.5. For
            ' example, 16 becomes 32 and 8 becomes 12. A share of 5 or less is left as is.
            Air_Aircraft_AsPercentage_Of_Land = Air_Aircraft_AsPercentage_Of_Land * 2
        ElseIf Air_Aircraft_AsPercentage_Of_Land > 9 Then
            Air_Aircraft_AsPercentage_Of_Land = Air_Aircraft_AsPercentage_Of_Land * 2
        ElseIf Air_Aircraft_AsPercentage_Of_Land > 5 Then
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 1.5)
        End If

        'RANDOMNESS

        Dim rnd As New Random(data.GameID + data.RegimeObj(data.Turn).id * 1000)

        ' The roll is deterministic per game and regime because of the seed. A roll of 0 to 9
        ' multiplies by 1.34, 10 to 19 by 0.6, 81 to 90 by 1.2 and 91 to 99 by 0.8. A roll of 20
        ' to 80 leaves the share unchanged.
        tempId = rnd.Next(0, 100)

        If tempId < 10 Then
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 1.34)
        ElseIf tempId < 20 Then
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 0.6)
        ElseIf tempId > 90 Then
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 0.8)
        ElseIf tempId > 80 Then
            Air_Aircraft_AsPercentage_Of_Land = CInt(Air_Aircraft_AsPercentage_Of_Land * 1.2)
        End If

        ' When the designer value is below 176, any aircraft share above 10 is capped at 10, 8 or
        ' 6, depending on the mining share.
        If CInt(Val(ai.game.Data.Designer)) < 176 Then
            If Air_Aircraft_AsPercentage_Of_Land > 10 Then
                If miningHexPct > 0.5 Then
                    Air_Aircraft_AsPercentage_Of_Land = 10
                ElseIf miningHexPct > 0.1 Then
                    Air_Aircraft_AsPercentage_Of_Land = 8
                Else
                    Air_Aircraft_AsPercentage_Of_Land = 6
                End If
            End If
        End If

        ai.AddLog("Air Yes : " & Air_Yes.ToString)
        ai.AddLog("Air FlakOnly : " & Air_JustFlak.ToString)
        ai.AddLog("Air % of Land : " & Air_Aircraft_AsPercentage_Of_Land.ToString)
        ai.AddLog("Flak % of Land : " & Air_Flak_AsPercentage_Of_Land.ToString)

        Dim totalStratBom As Integer = 0
        Dim totalSuppAir As Integer = 0

        For q = 0 To data.UnitCounter

            stackNr = q

            ' Only our own units with PreDef -1 that carry an air SF are counted, grouped by
            ' TempCategory 3 into totalStratBom and 13 into totalSuppAir.
            If data.UnitObj(q).Regime = data.Turn AndAlso data.UnitObj(q).PreDef = -1 Then
                If DrawMod.TGame.HandyFunctionsObj.HasUnitAirSF(q, False, False, False) Then
                    If data.UnitObj(q).TempCategory = 3 Then
                        totalStratBom = totalStratBom + 1
                    ElseIf data.UnitObj(q).TempCategory = 13 Then
                        totalSuppAir = totalSuppAir + 1
                    End If
                End If
            End If

        Next

        ' With no units in either category, cover and support both stay at 50.
        Air_Cover = 50
        Air_Support = 50


        If totalSuppAir > 0 Or totalStratBom > 0 Then


            ' Air_Cover starts as the category-13 share of the counted units. The ratio of our air
            ' to enemy air then pulls it toward a target. For example, with ourAirHighest 20 and
            ' enemy 59, tempKey = 2000 / 60 ≈ 33, which is below 50, so a cover of 40 becomes (200
            ' + 40) / 3 = 80 and support 20.
            Air_Cover = CInt((totalSuppAir * 100) / (totalStratBom + totalSuppAir))
            Air_Support = 100 - Air_Cover


            tempKey = CInt((100 * ourAirHighest) / (enemyAirWeightedAverage + 1))

            If tempKey < 50 Then

                Air_Cover = CInt((200 + Air_Cover) / 3)

            ElseIf tempKey < 75 Then

                Air_Cover = CInt((100 + Air_Cover) / 2)

            ElseIf tempKey > 340 Then

                Air_Cover = CInt((20 + Air_Cover) / 2)

            ElseIf tempKey > 200 Then

                Air_Cover = CInt((33 + Air_Cover) / 2)

            End If

            Air_Support = 100 - Air_Cover

        End If

        ' Both values are clamped to 20–100. They are then rescaled proportionally when their sum
        ' exceeds 100, and floored at 20 again. For example, cover 90 and support 20 rescale to 82
        ' and 18, and support is raised back to 20, giving a sum of 102.
        If Air_Cover < 20 Then Air_Cover = 20
        If Air_Support < 20 Then Air_Support = 20

        If Air_Cover > 100 Then Air_Cover = 100
        If Air_Support > 100 Then Air_Support = 100

        If Air_Cover + Air_Support > 100 Then

            tempKey = Air_Cover + Air_Support

            Air_Cover = CInt(Air_Cover * (100 / tempKey))
            Air_Support = CInt(Air_Support * (100 / tempKey))

        End If

        If Air_Cover < 20 Then Air_Cover = 20
        If Air_Support < 20 Then Air_Support = 20

        ai.AddLog("")
        ai.AddLog("Air_Cover: " & Air_Cover.ToString)
        ai.AddLog("Air_Support: " & Air_Support.ToString)
        ai.AddLog("")

        Dim ourtotalLoss As Integer = 0
        Dim ourtotalKills As Integer = 0

        ' SFTypeVar(81) gives the model row in slotRegimeModels, whose column 2 holds the owning
        ' regime ID. Only types with a positive row owned by the turn regime are summed.
        For sfTypeNr = 0 To ai.game.Data.SFTypeCounter

            stackNr = ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(81)

            If stackNr > 0 Then

                tempKey = CInt(Val(ai.game.Data.StringListObj(slotRegimeModels).GetData(0, stackNr, 2)))

                If tempKey = ai.game.Data.RegimeObj(ai.game.Data.Turn).id Then

                    ourtotalLoss = ourtotalLoss + ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(1)

                    OurLossDueToTank = OurLossDueToTank + ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(2)
                    OurLossDueToAir = OurLossDueToAir + ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(3)

                    ourtotalKills = ourtotalKills + ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(4)

                    ' Kills from unit groups 3 and 4 count as tank kills and kills from groups 8
                    ' and 9 count as air kills. Other groups add only to the total.
                    If ai.game.Data.SFTypeObj(sfTypeNr).UnitGroup = 3 Or ai.game.Data.SFTypeObj(sfTypeNr).UnitGroup = 4 Then
                        OurKillDueToTank = OurKillDueToTank + ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(4)
                    ElseIf ai.game.Data.SFTypeObj(sfTypeNr).UnitGroup = 8 Or ai.game.Data.SFTypeObj(sfTypeNr).UnitGroup = 9 Then
                        OurKillDueToAir = OurKillDueToAir + ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(4)
                    End If

                End If

            End If

        Next

        ' These lines must run after the loop, because they turn the raw counts into percentages
        ' of the totals. For example, 50 tank losses out of 200 becomes 25. With no losses or
        ' kills the raw sums are kept.
        If ourtotalLoss > 0 Then OurLossDueToTank = CInt((OurLossDueToTank * 100) / ourtotalLoss)
        If ourtotalLoss > 0 Then OurLossDueToAir = CInt((OurLossDueToAir * 100) / ourtotalLoss)

        If ourtotalKills > 0 Then OurKillDueToTank = CInt((OurKillDueToTank * 100) / ourtotalKills)
        If ourtotalKills > 0 Then OurKillDueToAir = CInt((OurKillDueToAir * 100) / ourtotalKills)


        Dim flakReq1 As Integer = 0
        Dim flakReq2 As Integer = 0
        Dim flakReq3 As Integer = 0
        Dim flakReq4 As Integer = 0

        ' These are the ideal and current flak counts for cities and units, read from this
        ' regime's keys in slotRegimeKeys.
        flakReq1 = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).id, 1, "Ai_IdealFlakCity", 2)))
        flakReq2 = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).id, 1, "Ai_CurrentFlakCity", 2)))
        flakReq3 = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).id, 1, "Ai_IdealFlakUnit", 2)))
        flakReq4 = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).id, 1, "Ai_CurrentFlakUnit", 2)))


        ai.AddLog("")
        ai.AddLog("ourTotalLoss : " & ourtotalLoss.ToString)
        ai.AddLog("OurLossDueToTank : " & OurLossDueToTank.ToString)
        ai.AddLog("OurLossDueToAir : " & OurLossDueToAir.ToString)
        ai.AddLog("ourTotalKills : " & ourtotalKills.ToString)
        ai.AddLog("OurKillDueToTank : " & OurKillDueToTank.ToString)
        ai.AddLog("OurKillDueToAir : " & OurKillDueToAir.ToString)
        ai.AddLog("")
        ai.AddLog("Ai_IdealFlakCity : " & flakReq1.ToString)
        ai.AddLog("Ai_CurrentFlakCity : " & flakReq2.ToString)
        ai.AddLog("Ai_IdealFlakUnit : " & flakReq3.ToString)
        ai.AddLog("Ai_CurrentFlakUnit : " & flakReq4.ToString)

        'INCREASE Air_Flak_AsPercentage_Of_Land by cities and units not flaked

        If Air_JustFlak = True Or Air_Yes = True Then
            ' The flak share is raised only when the regime uses air or flak and at least one
            ' ideal count is positive.
            If flakReq1 > 0 Or flakReq3 > 0 Then

                tempKey = 0

                Dim neededCityFlakByCount As Integer = 0
                Dim neededUnitFlakByCount As Integer = 0

                ' Multiplying the shortfall ratio back by the ideal gives flakReq1 − flakReq2,
                ' rounded. The result is negative when the current count exceeds the ideal.
                If flakReq1 > 0 Then neededCityFlakByCount = CInt(((flakReq1 - flakReq2) / flakReq1) * flakReq1)
                If flakReq3 > 0 Then neededUnitFlakByCount = CInt(((flakReq3 - flakReq4) / flakReq3) * flakReq3)

                Dim ourUnitCount As Integer = 0

                For q = 0 To data.UnitCounter
                    If data.UnitObj(q).Regime = data.Turn And data.UnitObj(q).PreDef = -1 Then
                        ourUnitCount = ourUnitCount + 1
                    End If
                Next

                ' Only zones owned by this regime whose location ID resolves to a location are
                ' counted.
                Dim ownZoneCount As Integer = 0

                For zone = 0 To DrawMod.TGame.Data.StringListObj(slotZones).Length
                    zoneNr = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(zone, 0)))
                    asOwner = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(zone, 8)))
                    If asOwner = RegimeId Then
                        asLocation = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(zone, 6)))
                        ownZoneLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(asLocation)
                        If ownZoneLoc > -1 Then
                            ownZoneCount = ownZoneCount + 1
                        End If
                    End If
                Next

                ' The shortfalls are scaled against the size of what needs cover. For example, a
                ' city shortfall of 3 with 5 owned zones gives 300 / (5 × 6) = 10.
                neededCityFlakByCount = CInt((neededCityFlakByCount * 100) / (5 * (ownZoneCount + 1)))
                neededUnitFlakByCount = CInt((neededUnitFlakByCount * 100) / (5 * (ourUnitCount + 1)))

                ' extraMod is enemy air as a percentage of ours, clamped to 33–500. Above 150 it
                ' is compressed by the successive steps. For example, 400 becomes 350, then 290,
                ' then 266, and stays there.
                Dim extraMod As Integer = CInt((100 * enemyAirWeightedAverage) / (ourAirHighest + 1))

                If extraMod < 33 Then extraMod = 33
                If extraMod > 500 Then extraMod = 500

                If extraMod > 150 Then extraMod = 150 + CInt((extraMod - 150) * 0.8)
                If extraMod > 200 Then extraMod = 200 + CInt((extraMod - 200) * 0.6)
                If extraMod > 250 Then extraMod = 250 + CInt((extraMod - 250) * 0.4)
                If extraMod > 300 Then extraMod = 300 + CInt((extraMod - 300) * 0.2)
                If extraMod > 350 Then extraMod = 350

                neededCityFlakByCount = CInt((neededCityFlakByCount * extraMod) / 100)
                neededUnitFlakByCount = CInt((neededUnitFlakByCount * extraMod) / 100)

                ' Each band is met when both needs fall below its limit or their sum falls below
                ' twice that limit. The added flak then grows 0, 3, 7, 12, 18, 25, 35 and 45 as
                ' the needs rise.
                If (neededCityFlakByCount < 5 And neededUnitFlakByCount < 5) Or (neededCityFlakByCount + neededUnitFlakByCount < 10) Then
                    Air_Flak_AsPercentage_Of_Land = Air_Flak_AsPercentage_Of_Land + 0
                ElseIf (neededCityFlakByCount < 10 And neededUnitFlakByCount < 10) Or (neededCityFlakByCount + neededUnitFlakByCount < 20) Then
                    Air_Flak_AsPercentage_Of_Land = Air_Flak_AsPercentage_Of_Land + 3
                ElseIf (neededCityFlakByCount < 25 And neededUnitFlakByCount < 25) Or (neededCityFlakByCount + neededUnitFlakByCount < 50) Then
                    Air_Flak_AsPercentage_Of_Land = Air_Flak_AsPercentage_Of_Land + 7
                ElseIf (neededCityFlakByCount < 40 And neededUnitFlakByCount < 40) Or (neededCityFlakByCount + neededUnitFlakByCount < 80) Then
                    Air_Flak_AsPercentage_Of_Land = Air_Flak_AsPercentage_Of_Land + 12
                ElseIf (neededCityFlakByCount < 60 And neededUnitFlakByCount < 60) Or (neededCityFlakByCount + neededUnitFlakByCount < 120) Then
                    Air_Flak_AsPercentage_Of_Land = Air_Flak_AsPercentage_Of_Land + 18
                ElseIf (neededCityFlakByCount < 80 And neededUnitFlakByCount < 80) Or (neededCityFlakByCount + neededUnitFlakByCount < 160) Then
                    Air_Flak_AsPercentage_Of_Land = Air_Flak_AsPercentage_Of_Land + 25
                ElseIf (neededCityFlakByCount < 100 And neededUnitFlakByCount < 100) Or (neededCityFlakByCount + neededUnitFlakByCount < 240) Then
                    Air_Flak_AsPercentage_Of_Land = Air_Flak_AsPercentage_Of_Land + 35
                Else
                    Air_Flak_AsPercentage_Of_Land = Air_Flak_AsPercentage_Of_Land + 45
                End If

                ai.AddLog("ADJUSTED Flak % of Land : " & Air_Flak_AsPercentage_Of_Land.ToString)

            End If
        End If

        ' For non-negative rounds this is every tenth round. Halving variables 1 to 6 of our
        ' models, after they were read above, lets older combat count for less in later shares.
        If ((ai.game.Data.Round + 10) Mod 10 = 0) Then

            For sfTypeNr = 0 To ai.game.Data.SFTypeCounter

                stackNr = ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(81)

                If stackNr > 0 Then

                    tempKey = CInt(Val(ai.game.Data.StringListObj(slotRegimeModels).GetData(0, stackNr, 2)))

                    If tempKey = ai.game.Data.RegimeObj(ai.game.Data.Turn).id Then

                        ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(1) = CInt(Math.Floor(ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(1) / 2))
                        ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(2) = CInt(Math.Floor(ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(2) / 2))
                        ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(3) = CInt(Math.Floor(ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(3) / 2))
                        ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(4) = CInt(Math.Floor(ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(4) / 2))
                        ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(5) = CInt(Math.Floor(ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(5) / 2))
                        ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(6) = CInt(Math.Floor(ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(6) / 2))

                    End If

                End If

            Next

        End If

        'ADD / REMOVE AIRBASES


        If Air_Yes = True Then

            ' The existing comment calls this a change of airbase assets. It runs only for owned
            ' zones whose asset family 551 level is below 1 and whose pop plus worker totals 100
            ' or more.
            For zone = 0 To DrawMod.TGame.Data.StringListObj(slotZones).Length

                zoneNr = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(zone, 0)))
                asOwner = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(zone, 8)))

                If asOwner = RegimeId Then

                    asLocation = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZones).Data(zone, 6)))
                    ownZoneLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(asLocation)

                    If ownZoneLoc > -1 Then

                        tempKey = DrawMod.TGame.EventRelatedObj.CheckHardcoded_AssetFamilyLevel(zoneNr, 551, DrawMod.TGame.Data.LocObj(ownZoneLoc).X, DrawMod.TGame.Data.LocObj(ownZoneLoc).Y, False)
                        'lets adjust level 0 first

                        If tempKey < 1 Then
                            Dim pop As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(slotZoneKeys).GetData2(0, zoneNr, 1, "pop", 2)))
                            pop = pop + CInt(Val(DrawMod.TGame.Data.StringListObj(slotZoneKeys).GetData2(0, zoneNr, 1, "worker", 2)))
                            If pop >= 100 Then
                                'change airbase assets
                                DrawMod.TGame.EventRelatedObj.DoExec(-1, 346, (18).ToString, zoneNr.ToString, (551).ToString, "0", "")
                            End If
                        End If


                    End If

                End If

            Next

            ' These are hex library-variable indices for current airbase points, previous airbase
            ' points and the zone number stored on a hex.
            Dim airIndex As Integer = DrawMod.TGame.Data.FindLibVar("airbasePoints", "SE_Data")
            Dim airIndex2 As Integer = DrawMod.TGame.Data.FindLibVar("prevAirbasePoints", "SE_Data")
            Dim airIndex3 As Integer = DrawMod.TGame.Data.FindLibVar("zones", "SE_Data")

            ' changeZone marks hexes already handled, so each hex with our air units is assessed
            ' only once, through the first such unit found there.
            Dim changeZone(,) As Boolean
            ReDim changeZone(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)


            Dim addOk As Boolean = False
            Dim removeOk As Boolean = False

            For q = 0 To data.UnitCounter

                stackNr = q

                If data.UnitObj(q).Regime = data.Turn AndAlso data.UnitObj(q).PreDef = -1 Then
                    If changeZone(data.UnitObj(stackNr).X, data.UnitObj(stackNr).Y) = False Then
                        If DrawMod.TGame.HandyFunctionsObj.HasUnitAirSF(q, False, False, False) Then

                            tempKey2 = 0

                            changeZone(data.UnitObj(q).X, data.UnitObj(q).Y) = True

                            ' The loop sums demand over every unit in the hex. Each SF with
                            ' Theater 2 and SFTypeVar(18) above 0 adds floor(sqrt(SFTypeVar(22)))
                            ' × Qty. For example, a value of 50 with Qty 3 adds 7 × 3 = 21.
                            For r = 0 To data.MapObj(0).hexobj(data.UnitObj(q).X, data.UnitObj(q).Y).UnitCounter

                                tempDoes = data.MapObj(0).hexobj(data.UnitObj(q).X, data.UnitObj(q).Y).UnitList(r)

                                For sfNr = 0 To data.UnitObj(tempDoes).SFCount

                                    tempAir = data.UnitObj(tempDoes).SFList(sfNr)
                                    tempType = data.SFObj(tempAir).Type

                                    If data.SFTypeObj(tempType).Theater = 2 Then
                                        If data.SFTypeObj(tempType).SFTypeVar(18) > 0 Then

                                            Dim tempCapac As Integer = data.SFTypeObj(tempType).SFTypeVar(22)

                                            tempKey2 = tempKey2 + CInt(Math.Floor(Math.Sqrt(tempCapac)) * data.SFObj(tempAir).Qty)

                                        End If
                                    End If

                                Next

                            Next

                            If tempKey2 > 0 Then

                                ' The larger of current and previous airbase points is compared
                                ' with the demand. An airlevel above demand allows one decrease
                                ' per call, at level 3 or more when airlevel / 5 still exceeds
                                ' demand. Otherwise an asset is added at level below 1, or one
                                ' level is added per call when the level is below 5 and level × 40
                                ' is below demand. For example, level 2 with demand 90 gives 80 <
                                ' 90, so the level is raised.
                                Dim airlevel As Integer = Math.Max(data.MapObj(0).hexobj(data.UnitObj(stackNr).X, data.UnitObj(stackNr).Y).GetHexLibVarValue(airIndex2),
                                            data.MapObj(0).hexobj(data.UnitObj(stackNr).X, data.UnitObj(stackNr).Y).GetHexLibVarValue(airIndex))
                                Dim airZoneNr As Integer = data.MapObj(0).hexobj(data.UnitObj(stackNr).X, data.UnitObj(stackNr).Y).GetHexLibVarValue(airIndex3)

                                If airZoneNr > 0 Then

                                    'found whether zone at location index 3

                                    If airlevel > tempKey2 Then

                                        Dim checkL As Integer = DrawMod.TGame.EventRelatedObj.CheckHardcoded_AssetFamilyLevel(airZoneNr, 551, data.UnitObj(stackNr).X, data.UnitObj(stackNr).Y, False)

                                        If checkL > 2 And removeOk = False Then
                                            If CInt(airlevel / 5) > tempKey2 Then
                                                removeOk = True
                                                DrawMod.TGame.EventRelatedObj.ExecHardcoded_AssetDecreaseLevel(airZoneNr, 551, 1, -1, data.UnitObj(stackNr).X, data.UnitObj(stackNr).Y)
                                            End If
                                        End If

                                    Else

                                        'not enough airbases

                                        Dim checkL As Integer = DrawMod.TGame.EventRelatedObj.CheckHardcoded_AssetFamilyLevel(airZoneNr, 551, data.UnitObj(stackNr).X, data.UnitObj(stackNr).Y, False)

                                        If checkL < 1 Then

                                            DrawMod.TGame.EventRelatedObj.Helper_AddAsset(airZoneNr, data.UnitObj(stackNr).X, data.UnitObj(stackNr).Y, 551, False)

                                        ElseIf checkL < 5 And addOk = False Then

                                            If checkL * 40 < tempKey2 Then

                                                addOk = True
                                                DrawMod.TGame.EventRelatedObj.ExecHardcoded_AssetIncreaseLevel(airZoneNr, 551, data.UnitObj(stackNr).X, data.UnitObj(stackNr).Y)


                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            Next

            ' valueMatrixClosed marks hexes held by other regimes and is then expanded.
            ' valueMatrixOpen marks SHQ positions and is expanded over roads. Both act as filters
            ' when the candidate hex for a new base is picked below.
            Dim valueMatrixOpen As New AIMatrix(ai)
            Dim valueMatrixClosed As New AIMatrix(ai)

            For x = 0 To data.MapObj(0).MapWidth
                For y = 0 To data.MapObj(0).MapHeight
                    If Not data.MapObj(0).hexobj(x, y).Regime = data.Turn Then
                        If Not data.MapObj(0).hexobj(x, y).Regime = -1 Then
                            valueMatrixClosed.Value(x, y) = 1
                        End If
                    End If
                Next
            Next

            valueMatrixClosed.ExpandValueWithoutConditions(2, -1)


            For r = 0 To ShqList.Counter

                shqHisId = ShqList.Id(r)
                shqHisNr = ai.game.HandyFunctionsObj.GetHistoricalUnitByID(shqHisId)
                shqUnitNr = ai.game.HandyFunctionsObj.GetUnitByHistorical(shqHisNr)
                shqName = data.HistoricalUnitObj(shqHisNr).Name

                valueMatrixOpen.Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y) = 1

            Next

            valueMatrixOpen.ExpandValueForAnyRegimeOverRoadOnly(1, 9999, -1)

            Dim valueMatrixRange As New AIMatrix(ai)
            Dim valueMatrixCity As New AIMatrix(ai)

            Dim totalRange As Integer = 0
            Dim tempCount As Integer = 0
            Dim tempCount2 As Integer = 0
            ' Each air unit sets its hex's range value to 60% of its maximum air range, at least
            ' 5, keeping the largest value per hex. For example, a range of 12 gives 7. Each
            ' non-air unit adds 100 to its hex in valueMatrixCity.
            For unit = 0 To data.UnitCounter
                If data.UnitObj(unit).Regime = data.Turn AndAlso data.UnitObj(unit).PreDef = -1 Then
                    If DrawMod.TGame.HandyFunctionsObj.HasUnitAirSF(unit, False, False, False) Then
                        tempId = DrawMod.TGame.HandyFunctionsObj.GetMaxAirRange(unit)
                        tempId = CInt(Math.Floor(tempId * 0.6))
                        If tempId < 5 Then tempId = 5
                        totalRange = totalRange + tempId
                        tempCount = tempCount + 1

                        tempCount2 = tempCount2 + 1

                        If tempId > valueMatrixRange.Value(data.UnitObj(unit).X, data.UnitObj(unit).Y) Then
                            valueMatrixRange.Value(data.UnitObj(unit).X, data.UnitObj(unit).Y) = tempId
                        End If
                    Else
                        valueMatrixCity.Value(data.UnitObj(unit).X, data.UnitObj(unit).Y) = valueMatrixCity.Value(data.UnitObj(unit).X, data.UnitObj(unit).Y) + 100
                    End If
                End If
            Next

            ' The average of the per-unit ranges is capped at 10. It is then stamped onto our
            ' hexes holding assets 551–559, which are counted as existing bases.
            If tempCount > 0 Then
                totalRange = CInt(totalRange / tempCount)
                If totalRange > 10 Then totalRange = 10
            End If

            Dim tempCountAirBase As Integer = 0

            If totalRange > 2 Then
                For r = 0 To data.StringListObj(slotAssets).Length
                    assetID = CInt(Val(data.StringListObj(slotAssets).Data(r, 1)))
                    If assetID >= 551 And assetID <= 559 Then
                        assetX = CInt(Val(data.StringListObj(slotAssets).Data(r, 3)))
                        assetY = CInt(Val(data.StringListObj(slotAssets).Data(r, 4)))
                        If assetX > -1 AndAlso data.MapObj(0).hexobj(assetX, assetY).Regime = data.Turn Then
                            tempCountAirBase = tempCountAirBase + 1
                            If totalRange > valueMatrixRange.Value(assetX, assetY) Then
                                valueMatrixRange.Value(assetX, assetY) = totalRange
                            End If
                        End If
                    End If
                Next
            End If

            valueMatrixRange.ExpandValueWithoutConditionsDimishWithOne(99)


            ' When existing bases number more than three times the air units, tempCount is zeroed,
            ' which blocks placement of a new base below.
            If tempCount2 * 3 < tempCountAirBase Then
                tempCount = 0
            End If

            ' City values are cleared wherever the expanded range matrix is positive, so only
            ' units outside current air range attract a base. The averaged result is also zeroed
            ' outside the open matrix.
            If tempCount > 0 AndAlso totalRange > 3 Then

                For x = 0 To data.MapObj(0).MapWidth
                    For y = 0 To data.MapObj(0).MapHeight
                        If valueMatrixRange.Value(x, y) > 0 Then
                            valueMatrixCity.Value(x, y) = 0
                        End If
                    Next
                Next

                Dim outMatrix As AIMatrix = valueMatrixCity.AverageValuesForAnyRegime(totalRange, False, False)


                For x = 0 To data.MapObj(0).MapWidth
                    For y = 0 To data.MapObj(0).MapHeight
                        If valueMatrixOpen.Value(x, y) < 1 Then
                            outMatrix.Value(x, y) = 0
                        End If
                    Next
                Next

                Dim its As Integer = 0
                Dim itsx As Integer = -1
                Dim itsy As Integer = -1


                ' The scan picks our hex with the highest averaged value of at least 10 that is
                ' not marked in the closed matrix. Because the test is strict, the first hex found
                ' in x-then-y order wins a tie.
                For x = 0 To data.MapObj(0).MapWidth
                    For y = 0 To data.MapObj(0).MapHeight
                        If data.MapObj(0).hexobj(x, y).Regime = data.Turn Then
                            If outMatrix.Value(x, y) > its Then
                                If outMatrix.Value(x, y) >= 10 Then
                                    If valueMatrixClosed.Value(x, y) < 1 Then
                                        its = outMatrix.Value(x, y)
                                        itsx = x
                                        itsy = y
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

                If its > 0 And itsx > -1 Then

                    tempId = data.MapObj(0).hexobj(itsx, itsy).GetHexLibVarValue(airIndex3)
                    tempKey2 = DrawMod.TGame.EventRelatedObj.CheckHardcoded_AssetFamilyLevel(tempId, 551, itsx, itsy, False)

                    ' An asset is added at the chosen hex only when its zone has no level of
                    ' family 551 there yet.
                    If tempKey2 < 1 Then
                        DrawMod.TGame.EventRelatedObj.Helper_AddAsset(tempId, itsx, itsy, 551, False)
                    End If

                End If

            End If

        End If

        Dim HQFoundFor As Boolean = False
        Dim HQFoundAgainFor As Boolean = True

        Dim trycounter As Integer = 0

        ' The loop makes one more pass whenever an HQ was removed, and stops after the fifth pass
        ' at most.
        Do While HQFoundAgainFor = True

            HQFoundFor = False
            HQFoundAgainFor = False
            trycounter = trycounter + 1

            For r = 0 To ShqList.Counter

                shqHisId = ShqList.Id(r)
                shqHisNr = ai.game.HandyFunctionsObj.GetHistoricalUnitByID(shqHisId)
                shqUnitNr = ai.game.HandyFunctionsObj.GetUnitByHistorical(shqHisNr)
                shqName = data.HistoricalUnitObj(shqHisNr).Name

                Dim connectedAirTotal As Integer = 0
                Dim connectedAirHQTotal As Integer = 0

                Dim units As New SimpleList
                Dim airhqs As New SimpleList


                For x = 0 To data.UnitCounter

                    ' Air HQs directly under this SHQ are those with HistoricalUnit TempVar1 1,
                    ' IsHQ and Type 5. Each one is listed in airhqs.
                    If data.UnitObj(x).HQ = shqUnitNr And data.UnitObj(x).PreDef = -1 Then

                        tempId = data.UnitObj(x).Historical

                        If tempId > -1 Then

                            If data.HistoricalUnitObj(tempId).TempVar1 = 1 And data.UnitObj(x).IsHQ = True And data.HistoricalUnitObj(tempId).Type = 5 Then

                                connectedAirHQTotal = connectedAirHQTotal + 1

                                airhqs.Add(x, 0, 0, 0, 0, 0, 0, True, False)

                            End If

                        End If

                    End If


                    ' Each non-HQ air unit in this SHQ's chain is counted. A unit already under a
                    ' qualifying air HQ is recorded against that HQ through AddWeight. Any other
                    ' unit goes into units to await assignment.
                    If ai.game.HandyFunctionsObj.IsUnitInHQChain(x, shqUnitNr) = True And data.UnitObj(x).PreDef = -1 Then
                        If data.UnitObj(x).IsHQ = False And data.UnitObj(x).PreDef = -1 And data.UnitObj(x).SFCount > -1 Then

                            If ai.game.HandyFunctionsObj.HasUnitAirSF(x, False, False, False) Then

                                connectedAirTotal = connectedAirTotal + 1

                                tempId = 0

                                If data.UnitObj(x).HQ > -1 Then

                                    assetID = data.UnitObj(x).HQ
                                    tempDoes = data.UnitObj(assetID).Historical

                                    If data.UnitObj(assetID).IsHQ = True And data.HistoricalUnitObj(tempDoes).TempVar1 = 1 And data.HistoricalUnitObj(tempDoes).Type = 5 Then
                                        tempId = 1
                                        airhqs.AddWeight(assetID, 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If

                                End If

                                If tempId = 0 Then
                                    units.Add(x, 1, 0, 0, 0, 0, 0, True, False)
                                End If

                            End If
                        End If
                    End If

                Next

                ' One air HQ is disbanded when HQs × 7 exceeds air units + 9. For example, 3 HQs
                ' with 10 air units gives 21 > 19. After Sort, the entry at index 0 is removed.
                If connectedAirHQTotal * 7 > connectedAirTotal + 7 + 2 And airhqs.Counter > -1 Then

                    airhqs.Sort()

                    Dim tempCount As Integer = airhqs.Id(0)

                    ' Subordinates of the HQ being removed pass to its own parent HQ and join the
                    ' units list, but only when that HQ itself has a parent.
                    For x = 0 To data.UnitCounter
                        If data.UnitObj(x).HQ = tempCount Then
                            If data.UnitObj(tempCount).HQ > -1 Then
                                data.UnitObj(x).HQ = data.UnitObj(tempCount).HQ
                                units.Add(x, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next

                    assetID = data.UnitObj(tempCount).Historical
                    tempDoes = data.HistoricalUnitObj(assetID).ID

                    ' The slotChar row is found through the HQ's historical ID, and columns 6 and
                    ' 7 of that row are reset before the unit is removed.
                    tempType = CInt(Val(data.StringListObj(slotChar).GetData2(6, 3, 7, tempDoes, 0)))

                    If tempType > 0 Then
                        data.StringListObj(slotChar).SetData(0, tempType, 6, 1, False)
                        data.StringListObj(slotChar).SetData(0, tempType, 7, 0, False)
                    End If

                    data.RemoveUnit(tempCount, Nothing, False)
                    airhqs.RemoveNr(0)

                    HQFoundFor = True

                End If

                ' After a removal the SHQ loop stops, and the outer loop restarts with a fresh
                ' count.
                If HQFoundFor = True Then
                    Exit For
                End If

                ' A new air HQ is added at the SHQ's hex when HQs × 7 is below the air units. For
                ' example, 1 HQ with 9 air units gives 7 < 9. The new unit is taken to be the one
                ' at index UnitCounter.
                If connectedAirHQTotal * 7 < connectedAirTotal Then
                    ai.game.EventRelatedObj.Helper_AddAirOHQ(data.Turn, data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y)
                    ai.game.Data.UnitObj(ai.game.Data.UnitCounter).HQ = shqUnitNr
                    airhqs.Add(ai.game.Data.UnitCounter, 0, 0, 0, 0, 0, 0, True, False)
                End If


                ' Unassigned units are taken from the end of the list and placed under each HQ
                ' whose weight is below 7, until that HQ reaches 7.
                For hq = 0 To airhqs.Counter

                    tempId = airhqs.Id(hq)

                    If airhqs.Weight(hq) < 7 Then

                        For unit = units.Counter To 0 Step -1

                            If airhqs.Weight(hq) < 7 Then

                                unitnr = units.Id(unit)
                                data.UnitObj(unitnr).HQ = tempId

                                airhqs.Weight(hq) = airhqs.Weight(hq) + 1
                                units.RemoveNr(unit)

                            End If

                        Next
                    End If

                Next


            Next

            If HQFoundFor = True Then
                HQFoundAgainFor = True
            End If

            If trycounter > 4 Then
                HQFoundAgainFor = False
            End If

        Loop

        ' Flak is enabled for the AI whenever the final state is air or flak-only.
        If Air_JustFlak = True Or Air_Yes = True Then
            ai.SE1_USEFLAK = True
        End If

        ai.WriteLog(loggingSub)

    End Sub

End Class
