' Applies the after-effects of a resolved combat to the string-list tables of the game passed in.
' DoStructuralDamageCall lets the target hex's bunker points cut the structural damage first. It
' spreads what is left over the assets recorded in that hex, may destroy some of them and may cost
' the hex's zone population through exposure effects. It then sends one report to the combat
' sentence text, to cc.AddBiggy and to the defender's detailed reports. EndCombatCall raises skill
' counters and XP for the character ids held in SL, draws one attacker-side character and plays a
' voiceover for it. EndBattleCall caps item weights of living units, lowers historical feat
' counters, trims unit feats and grows model values weighted by MODL; all three read class-level
' slot numbers, and DoStructuralDamageCall also reads rememberRadPts and hazardLevel.
Partial Public Class CustomCombatCalls

    ''' <summary>
    ''' Text is gathered in str in pieces, and later pieces are put in front, so the final report
    ''' reads: atomic notice, radiation losses, combat population losses, bunker line, then the
    ''' per-asset results.
    ''' </summary>
    Sub DoStructuralDamageCall(ByRef cc As CombatClass, ByVal game As GameClass, ByVal damPts As Integer)
        Dim pm As Integer

        pm = CInt(cc.CombatRound / 3) + 1

        Dim str As String
        str = ""

        Dim aa As Integer, bb As Integer
        Dim cc_i As Integer, cc_count As Integer
        Dim dd As Integer, ee As Integer, ff As Integer
        Dim gg As Integer, hh As Integer, ii As Integer
        Dim jj As Integer, kk As Integer, nn As Integer, mm As Integer
        Dim oo As Single
        Dim halvedTimes As Single

        Dim pp As Integer, qq As Integer
        Dim rr As Integer, ss As Integer
        Dim zoneID As Integer
        Dim yy As Integer
        Dim typeGroup As Integer, linkedAsset As Integer
        Dim cachedPop As Integer, cachedWorkers As Integer, cachedFolk As Integer
        Dim radPop As Integer, radWorkers As Integer, radFolk As Integer
        zoneID = -1

        aa = -1

        Dim bunkerPoints As Integer

        ' The zone id is read before the damage check, but nothing else uses it when damPts is
        ' below 1.
        mm = game.Data.FindLibVar("Zones", "SE_Data")
        rr = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(mm)
        zoneID = rr

        ' Damage below 1 ends the call before anything is reported, including the radiation block
        ' further down, even when rememberRadPts is positive.
        If damPts < 1 Then
            Exit Sub
        End If

        hh = DrawMod.TGame.Data.FindLibVar("bunkerPoints", "SE_Data")
        bunkerPoints = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(hh)

        ' halvedTimes adds up the fraction of a full halving that each pass of the bunker loop
        ' applies; it only feeds the message.
        halvedTimes = 0

        ' nn keeps the incoming damage for the whole loop: each pass uses up nn bunker points and
        ' scales the halving by how many points were still left.
        nn = damPts

        If bunkerPoints > 0 And hh > -1 Then
            qq = bunkerPoints

            ' Trace with 10 damage and 15 bunker points: pass one has oo = 1, removes ceil(5) + 1
            ' = 6 and leaves 4 damage and 5 points; pass two has oo = 0.5, removes ceil(1) + 1 = 2
            ' and leaves 2 damage and 0 points, so the message says 1.5x and 2. The extra 1 per
            ' pass makes damage fall every time, so the loop ends.
            Do While qq > 0 And damPts > 0
                mm = Math.Min(qq, nn)
                oo = CSng(mm / nn)
                If oo > 1 Then
                    oo = 1
                End If
                rr = CInt(Math.Ceiling(damPts * 0.5 * oo))
                halvedTimes = halvedTimes + oo

                qq = qq - nn
                If qq < 0 Then
                    qq = 0
                End If
                damPts = damPts - (rr + 1)
                If damPts < 0 Then
                    damPts = 0
                End If
            Loop
            str = str & bunkerPoints.ToString & " Bunker Points halved the structural damage " & Math.Round(CDbl(halvedTimes), 1).ToString & "x times letting: " & damPts.ToString & " structural damage through."
        End If

        If damPts > 0 Then
            ' Combat type 5 also adds the damage that got past the bunkers to the hex's aiStrucDam
            ' value, when that variable exists.
            If cc.CombatType = 5 Then
                aa = game.Data.FindLibVar("aiStrucDam", "SE_Data")
                If aa > -1 Then
                    bb = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(aa)
                    bb = CInt(bb + damPts)
                    game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).SetHexLibVarValue(aa, bb)
                End If
            End If

            Dim present As SimpleList
            Dim theoCap As Integer

            present = New SimpleList
            theoCap = 0

            ' The first pass collects every asset whose columns 3 and 4 equal the target hex.
            ' Column 2 is summed into theoCap, and each asset goes into present with its column-9
            ' id, its column-6 damage before this attack and its type's column-29 value, read back
            ' below as Data1, Data2 and Data3.
            For cc_i = 0 To game.Data.StringListObj(slotAssets).Length
                jj = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 3)))
                nn = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 4)))
                If jj = cc.TargetX And nn = cc.TargetY Then
                    kk = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 2)))
                    ee = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 6)))

                    dd = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 2)))

                    theoCap += kk
                    gg = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 9)))
                    ff = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 1)))

                    ' When the asset-type table's Width is below 29, Data3 is 0 and no percentage
                    ' is taken off.
                    If game.Data.StringListObj(slotAssetTypes).Width >= 29 Then
                        aa = CInt(Val(game.Data.StringListObj(slotAssetTypes).GetData(0, ff, 29)))
                    Else
                        aa = 0
                    End If

                    present.Add(gg, kk * 10 + 10, gg, ee, aa, 0, 0, True, False)
                End If
            Next cc_i

            ' Per-asset damage divides by present.Counter, the last index, with a floor of 1, then
            ' adds a third of the damage: 60 damage on three assets gives 30 + 20 = 50 each, and
            ' on one or two assets 60 + 20 = 80 each.
            If present.Counter > -1 Then
                aa = CInt(damPts / Math.Max(1, present.Counter))

                aa = aa + CInt(damPts / 3)
                If aa < 1 Then
                    aa = 1
                End If
                bb = damPts

                yy = 0

                ' Every asset starts from the same aa, which is flattened by the bands below and
                ' then cut by that asset's own Data3 percentage.
                For cc_i = 0 To present.Counter

                    ee = CInt(Val(game.Data.StringListObj(slotAssets).GetData(9, present.Data1(cc_i), 6)))
                    bb = aa
                    ' The bands apply one after another, each shrinking the excess over its floor:
                    ' 1000 becomes 550 after the first, 317 after the second and 304 after the
                    ' third, while 250 only becomes 175. The last check caps the result at 700.
                    If bb > 100 Then
                        bb = 100 + CInt((bb - 100) / 2)
                    End If
                    If bb > 200 Then
                        bb = 200 + CInt((bb - 200) / 3)
                    End If
                    If bb > 300 Then
                        bb = 300 + CInt((bb - 300) / 4)
                    End If
                    If bb > 400 Then
                        bb = 400 + CInt((bb - 400) / 5)
                    End If
                    If bb > 500 Then
                        bb = 500 + CInt((bb - 500) / 6)
                    End If
                    If bb > 600 Then
                        bb = 600 + CInt((bb - 600) / 7)
                    End If
                    If bb > 700 Then
                        bb = 700
                    End If

                    ' A positive Data3 removes that percentage, so 304 with Data3 of 25 becomes
                    ' 228; a value over 100 would go below zero, so the result clamps to 0.
                    If present.Data3(cc_i) > 0 Then

                        bb = CInt(bb - bb * present.Data3(cc_i) / 100)

                        If bb < 0 Then
                            bb = 0
                        End If

                    End If

                    ' The damage is added to the column-6 value freshly read by asset id, not to
                    ' Data2, and is written back at once.
                    ee = ee + bb

                    ' yy totals the damage actually applied, for the summary sentence.
                    yy = yy + bb

                    game.Data.StringListObj(slotAssets).SetData(9, present.Data1(cc_i), 6, ee, False)

                Next cc_i

                str = str & "Attack did " & yy.ToString & " of damage to the Assets in the hex. "

                ' The second pass finds each asset again by id; a row that is no longer there is
                ' skipped, such as one removed as a linked asset earlier in this loop.
                For cc_count = 0 To present.Counter
                    cc_i = game.Data.StringListObj(slotAssets).FindRow(9, present.Data1(cc_count))
                    If cc_i > -1 Then
                        ff = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 1)))
                        ' kk is the level from the asset type's column 2, which sets both the
                        ' destruction threshold and the Roman numeral added to the name.
                        kk = CInt(Val(game.Data.StringListObj(slotAssetTypes).GetData(0, ff, 2)))

                        ee = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 6)))

                        jj = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 3)))
                        nn = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 4)))
                        dd = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 2)))
                        gg = CInt(Val(game.Data.StringListObj(slotAssets).Data(cc_i, 9)))
                        typeGroup = CInt(game.Data.StringListObj(slotAssetTypes).GetData(0, ff, 14))

                        Dim nameStr As String
                        nameStr = game.Data.StringListObj(slotAssetTypes).GetData(0, ff, 1)
                        If kk > 0 Then
                            nameStr = nameStr & " " & game.HandyFunctionsObj.GetRomanNumerical(kk)
                        End If

                        yy = 0

                        ' Damage above 200 per level gives a destruction chance of one percent per
                        ' 10 excess points, rounded up. Level 2 with 550 damage has ceil(150 / 10)
                        ' = 15 percent; level 0 has no threshold, so 300 damage means 30 percent,
                        ' and an excess of 991 or more makes destruction certain.
                        If ee > (200 * kk) Then
                            ii = ee - (200 * kk)
                            ii = CInt(Math.Ceiling(ii / 10))
                            If DrawMod.RandyNumber.Next(0, 100) < ii Then
                                yy = 1
                                str = str & nameStr & " was completely obliterated. "

                                aa = game.Data.StringListObj(slotAssets).FindRow(9, gg)
                                game.Data.StringListObj(slotAssets).RemoveRow(aa)

                                ' When an asset of level 1 or higher is destroyed, the type of the
                                ' same group (column 14) at level kk + 1 is looked up; an asset of
                                ' that type in the same hex is removed too, but only if its column
                                ' 8 is 1 or more.
                                If kk >= 1 Then
                                    kk = kk + 1
                                    bb = CInt(Val(game.Data.StringListObj(slotAssetTypes).GetData2(14, typeGroup, 2, kk, 0)))
                                    If bb > 0 Then
                                        linkedAsset = CInt(Val(game.Data.StringListObj(slotAssets).GetData3(3, jj, 4, nn, 1, bb, 9)))
                                        If linkedAsset > 0 Then
                                            aa = CInt(Val(game.Data.StringListObj(slotAssets).GetData(9, linkedAsset, 8)))
                                            If aa >= 1 Then
                                                aa = game.Data.StringListObj(slotAssets).FindRow(9, linkedAsset)
                                                game.Data.StringListObj(slotAssets).RemoveRow(aa)
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        End If
                        ' A surviving asset reports the damage added by this attack: its current
                        ' column-6 value minus the Data2 value taken before it.
                        If yy = 0 Then
                            bb = ee - present.Data2(cc_count)
                            str = str & nameStr & " survived the attack but suffered " & bb.ToString & " damage points. "
                        End If
                    End If
                Next cc_count
            End If
            ' Population loss needs a zone, damage left after the bunkers and a Designer value of
            ' at least 186. Trace: 300 damage against a theoCap of 3 gives 5 * min(1, 300 / 600) =
            ' 2.5, and a hazardLevel of 1 scales it by 1.5 to 3.75.
            If zoneID > 0 And damPts > 0 And CInt(Val(game.Data.Designer)) >= 186 Then
                oo = CSng(5 * Math.Min(1, damPts / (Math.Max(1, theoCap) * 200)) * Math.Max(1.0F, hazardLevel + 0.5F))

                If oo > 50 Then
                    oo = 50
                End If

                ' The whole part of oo is the exposure amount and the fraction is the percent
                ' chance of one more, so 3.75 gives 3, raised to 4 with 75 percent odds.
                ff = CInt(Math.Floor(oo))

                nn = CInt(oo * 100.0F) - ff * 100

                If nn > DrawMod.RandyNumber.Next(0, 100) Then
                    ff = ff + 1
                End If
                If ff > 0 Then

                    Dim bbc As HelperEconomyData

                    ' The zone's economy is loaded with Input, and pop, worker and freeFolk are
                    ' read before and after the exposure effect with ff as its last argument,
                    ' before Output is called. Only drops are counted, so a rise leaves a loss at
                    ' 0.
                    bbc = New HelperEconomyData(game, "SE_Data")
                    bbc.zoneId = zoneID
                    bbc.zoneName = game.Data.StringListObj(bbc.slotZones).GetData(0, zoneID, 7)
                    bbc.locId = CInt(Val(game.Data.StringListObj(bbc.slotZones).GetData(0, zoneID, 6)))

                    bbc.locNr = -1
                    If bbc.locId > 0 Then
                        bbc.locNr = game.HandyFunctionsObj.GetLocationByID(bbc.locId)
                    End If

                    bbc.origRegimeId = CInt(Val(game.Data.StringListObj(bbc.slotZones).GetData(0, zoneID, 8)))
                    bbc.regid = bbc.origRegimeId
                    bbc.origRegimeNr = -1

                    bbc.Input(bbc.origRegimeId)

                    mm = bbc.pop

                    nn = bbc.worker

                    qq = bbc.freeFolk

                    game.EventRelatedObj.ZoneEconomy_ExposureEffects(bbc, "SE_Data", cc.TargetX, cc.TargetY, 0, ff)

                    rr = bbc.pop

                    ss = bbc.worker

                    pp = bbc.freeFolk

                    If mm > rr Then
                        cachedPop = mm - rr

                    End If
                    If nn > ss Then
                        cachedWorkers = nn - ss

                    End If
                    If qq > pp Then
                        cachedFolk = qq - pp
                    End If

                    bbc.Output(bbc.origRegimeId)

                    ' The measured losses are multiplied by 100 only for the message.
                    cachedPop = cachedPop * 100
                    cachedWorkers = cachedWorkers * 100
                    cachedFolk = cachedFolk * 100
                End If
            End If


            ' The loss line goes in front of the asset text built so far.
            If cachedPop > 0 Or cachedWorkers > 0 Or cachedFolk > 0 Then
                str = cachedPop.ToString & " Population and " & cachedWorkers.ToString & " Workers and " & cachedFolk.ToString & " Free Folk lost in combat. " & str
            End If
        End If

        ' The radiation block runs whenever rememberRadPts is positive and damPts was at least 1
        ' on entry, whether or not any damage got past the bunkers. It passes rememberRadPts * 3
        ' as the fourth argument and 0 as the last, the mirror of the combat exposure call above.
        If rememberRadPts > 0 Then
            ' Without a zone no losses are measured, but the atomic notice below is still added.
            If zoneID > 0 Then

                Dim bbb As HelperEconomyData

                bbb = New HelperEconomyData(game, "SE_Data")
                bbb.zoneId = zoneID
                bbb.zoneName = game.Data.StringListObj(bbb.slotZones).GetData(0, zoneID, 7)
                bbb.locId = CInt(Val(game.Data.StringListObj(bbb.slotZones).GetData(0, zoneID, 6)))

                bbb.locNr = -1
                If bbb.locId > 0 Then
                    bbb.locNr = game.HandyFunctionsObj.GetLocationByID(bbb.locId)
                End If
                bbb.origRegimeId = CInt(Val(game.Data.StringListObj(bbb.slotZones).GetData(0, zoneID, 8)))
                bbb.regid = bbb.origRegimeId
                bbb.origRegimeNr = -1
                bbb.Input(bbb.origRegimeId)
                rr = bbb.pop
                ss = bbb.worker
                pp = bbb.freeFolk

                game.EventRelatedObj.ZoneEconomy_ExposureEffects(bbb, "SE_Data", cc.TargetX, cc.TargetY, rememberRadPts * 3, 0)

                qq = bbb.pop
                yy = bbb.worker
                kk = bbb.freeFolk

                If rr > qq Then
                    radPop = rr - qq

                End If
                If ss > yy Then
                    radWorkers = ss - yy

                End If
                If pp > kk Then
                    radFolk = pp - kk
                End If

                bbb.Output(bbb.origRegimeId)

                radPop = radPop * 100
                radWorkers = radWorkers * 100
                radFolk = radFolk * 100
            End If
            If radPop > 0 Or radWorkers > 0 Or radFolk > 0 Then
                str = radPop.ToString & " Population and " & radWorkers.ToString & " Workers and " & radFolk.ToString & " Free Folk lost in strike. " & str
            End If
            ' The atomic notice is put in front last, so it opens the report.
            str = "Attack by " & game.Data.RegimeObj(cc.AttackerRegime).Name & " made use of Atomic weapons. " & rememberRadPts.ToString & " of RAD points has been added to Hex. " & str


        End If
        ' The single-line text goes to CombatOneSentenceCustom and AddBiggy; only the
        ' detailed-report copy gets a line break after each sentence and the hex name and
        ' coordinates in front.
        If str.Length > 0 Then
            game.EditObj.CombatOneSentenceCustom = game.EditObj.CombatOneSentenceCustom & str
            cc.AddBiggy(str)
            str = str.Replace(". ", "." & vbCrLf)
            str = game.EventRelatedObj.CheckHexName(cc.TargetX, cc.TargetY, 0, 0) & "(" & cc.TargetX.ToString & "," & cc.TargetY.ToString & ") was attacked." & vbCrLf & str
            ' The detailed report is filed under the zone id and the defender regime's id.
            DrawMod.TGame.EventRelatedObj.Helper_AddDetailedReport(DetailType.Combat, zoneID, str, game.Data.RegimeObj(cc.DefenderRegime).id)
            ' A strike of 200 or more RAD points on a defender that is not AI, inside a zone, also
            ' files a separate Nuke report holding only the atomic notice and the radiation
            ' losses.
            If rememberRadPts >= 200 And game.Data.RegimeObj(cc.DefenderRegime).AI = False And zoneID > 0 Then

                str = game.EventRelatedObj.CheckHexName(cc.TargetX, cc.TargetY, 0, 0) & "(" & cc.TargetX.ToString & "," & cc.TargetY.ToString & ") was attacked." & vbCrLf & "Attack by " & game.Data.RegimeObj(cc.AttackerRegime).Name & " made use of Atomic weapons. " & rememberRadPts.ToString & " of RAD points has been added to Hex. "

                If radPop > 0 Or radWorkers > 0 Or radFolk > 0 Then
                    str = str & radPop.ToString & " Population and " & radWorkers.ToString & " Workers and " & radFolk.ToString & " Free Folk lost in strike. "
                End If

                game.EventRelatedObj.Helper_AddDetailedReportPlusData(DetailType.Nuke, zoneID, str, game.Data.RegimeObj(cc.DefenderRegime).id, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The weights in SL are overwritten in place with their fourth roots before the skill picks,
    ''' and the XP loop walks a shuffled copy of its ids.
    ''' </summary>
    Sub EndCombatCall(ByRef cc As CombatClass, ByVal game As GameClass)

        Dim chosenID As Integer
        Dim winLeader As Integer

        winLeader = -1
        chosenID = -1

        Dim cc_i As Integer, cc_count As Integer, pm As Integer, dd As Integer
        Dim bb As String
        Dim ee As Integer, tempNr As Integer, xp As Integer
        Dim chosenE As Integer

        winLeader = -1

        ' pm is the number of skill picks: rounds 0 and 1 give 1, rounds 2 to 4 give 2 and rounds
        ' 5 to 7 give 3. Dividing a whole number by 3 never leaves an exact half, so CInt's
        ' rounding to even never applies here.
        pm = CInt(cc.CombatRound / 3) + 1

        Dim present As SimpleList
        present = New SimpleList

        ' Each combat unit's temporary type bitmap is disposed and cleared.
        For cc_i = 0 To cc.UCounter
            ee = cc.UList(cc_i).UNr
            If IsNothing(game.Data.UnitObj(ee).tempSFTypeBitmap) = False Then
                game.Data.UnitObj(ee).tempSFTypeBitmap.Dispose()
                game.Data.UnitObj(ee).tempSFTypeBitmap = Nothing
            End If
        Next cc_i

        dd = 0

        ' Positive weights become their rounded fourth root, so 81 and 50 both become 3 and 10000
        ' becomes 10, which flattens the odds of the weighted picks below.
        For cc_i = 0 To Me.SL.Counter
            If Me.SL.Weight(cc_i) > 0 Then
                Me.SL.Weight(cc_i) = CInt(Math.Sqrt(Math.Sqrt(Me.SL.Weight(cc_i))))
            End If
            ' Each SL id also goes into present with a random weight of 1 to 99 before the reverse
            ' sort, so the order in which the XP loop visits characters changes from call to call.
            present.AddWeight(SL.Id(cc_i), DrawMod.RandyNumber.Next(1, 100), 0, 0, 0, 0, 0, True, False, False)
            dd = dd + 1
        Next cc_i

        present.ReverseSortHighSpeed(False)
        If Me.SL.Counter > -1 Then
            ' Each of the pm picks draws an id by weight and maps it back with FindNr to read
            ' Data1. It then adds 1 to column 4 of the skill row whose column 0 is that id and
            ' whose column 1 is Data1; the same pair can be picked more than once.
            For cc_count = 1 To pm
                tempNr = Me.SL.GetRandomIdbasedOnWeight

                tempNr = Me.SL.FindNr(tempNr, -1, -1, -1, -1, -1)
                chosenID = Me.SL.Id(tempNr)
                chosenE = Me.SL.Data1(tempNr)

                tempNr = CInt(Val(game.Data.StringListObj(slotCharSkill).GetData2(0, chosenID, 1, chosenE, 4)))
                tempNr = tempNr + 1
                game.Data.StringListObj(slotCharSkill).SetData2(0, chosenID, 1, chosenE, 4, tempNr, True)

            Next cc_count
        End If


        Dim winList As SimpleList

        winLeader = -1
        winList = New SimpleList

        ' The base XP is 20 when the character's regime (column 5) is the attacker and BattleEnded
        ' is 1, or is another regime and BattleEnded is 2, and 10 otherwise. Attacker-side
        ' characters also enter winList once, with weight 100 when column 6 is 3 and 10 otherwise.
        For cc_count = 0 To present.Counter
            chosenID = present.Id(cc_count)
            tempNr = present.Weight(cc_count)
            dd = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, chosenID, 5)))
            chosenE = game.HandyFunctionsObj.GetRegimeByID(dd)

            xp = 0
            If cc.AttackerRegime = chosenE Then
                If winList.FindNr(chosenID, -1, -1, -1, -1, -1) = -1 Then
                    If CInt(Val(game.Data.StringListObj(slotChar).GetData(0, chosenID, 6))) = 3 Then
                        winList.Add(chosenID, 100, 0, 0, 0, 0, 0, True, False)
                    Else
                        winList.Add(chosenID, 10, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
                If cc.BattleEnded = 1 Then
                    xp = xp + 20
                Else
                    xp = xp + 10
                End If
            Else
                If cc.BattleEnded = 2 Then
                    xp = xp + 20
                Else
                    xp = xp + 10
                End If
            End If

            tempNr = 0
            ' The round bonus adds ceil(round / 3) for each round up to 10, so five rounds give 1
            ' + 1 + 1 + 2 + 2 = 7 and ten or more give the most, 22; pm is reused as the counter
            ' because the picks are done.
            For pm = 1 To cc.CombatRound
                If pm <= 10 Then
                    tempNr = tempNr + CInt(Math.Ceiling(pm / 3))
                End If
            Next

            xp = xp + tempNr

            ' The divisors stack: a column 6 of 4 divides by 3, then combat type 13 divides by 6
            ' or type 3 by 2. An attacker with BattleEnded 1 after five rounds of type 3 gets
            ' CInt(27 / 2) = 14, because CInt rounds halves to even.
            If CInt(Val(game.Data.StringListObj(slotChar).GetData(0, chosenID, 6))) = 4 Then
                xp = CInt(xp / 3)
            End If

            If cc.CombatType = 13 Then
                xp = CInt(xp / 6)
            ElseIf cc.CombatType = 3 Then
                xp = CInt(xp / 2)
            End If

            ' Helper_ModifyXPGain adjusts the total last, before it is added to column 17 and
            ' logged.
            xp = game.EventRelatedObj.Helper_ModifyXPGain(xp, chosenID)

            cc_i = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, chosenID, 17)))
            cc_i = cc_i + xp

            game.EventRelatedObj.AddLeaderTempLog(chosenID, "Gained " & xp.ToString & " XP during combat in " & game.HandyFunctionsObj.GetHexName(cc.TargetX, cc.TargetY, 0, False))

            game.Data.StringListObj(slotChar).SetData(0, chosenID, 17, cc_i, False)
        Next

        ' PersonalCombatRoll runs only when BattleEnded is 1, after all XP has been handed out.
        If cc.BattleEnded = 1 Then

            PersonalCombatRoll(cc, game, -1, -1, 0, "", False, True)

        End If

        ' One attacker-side character is drawn by winList weight, so a column 6 of 3 makes that
        ' character ten times as likely. With no attacker-side characters winLeader stays -1 and
        ' no voiceover plays.
        If winList.Counter > -1 Then
            winLeader = winList.GetRandomIdbasedOnWeight()
        End If
        ' dd defaults to 1; a column 15 of 2 on the drawn character switches the clips to the
        ' voiceovers_female folders as .ogg files.
        dd = 1
        If winLeader > -1 Then
            dd = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, winLeader, 15)))
        End If

        Dim femaleVoiceSet As Integer

        femaleVoiceSet = 1
        Dim femaleSetRandom As Random
        ' Every Random here is seeded with winLeader, so a given character always gets the same
        ' female set (1 to 4) and the same clip number within each kind of clip.
        femaleSetRandom = New Random(winLeader)
        femaleVoiceSet = femaleSetRandom.Next(1, 5)
        If cc.dontUseSfx = False Then
            ' Combat type 3 plays an acknowledged clip numbered 1 to 20, whatever BattleEnded is.
            If cc.CombatType = 3 Then
                If winLeader > -1 Then
                    Dim ackRandom As Random

                    ackRandom = New Random(winLeader)
                    chosenID = ackRandom.Next(1, 21)

                    If dd = 2 Then
                        bb = game.AppPath & "sound/voiceovers_female" & femaleVoiceSet.ToString & "/acknowledged" & chosenID.ToString & ".ogg"
                    Else
                        bb = game.AppPath & "sound/voiceovers/acknowledged" & chosenID.ToString & ".wav"
                    End If

                    ' Sound plays only when the AI is not running and the regime whose turn it is
                    ' is not AI.
                    If game.AIRunning = False And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                        SoundMod.PlayAWave(bb, game.EditObj, False, 0)
                    End If
                End If

            ElseIf cc.CombatType = 13 Or cc.CombatType = 5 Then
                If winLeader > -1 Then

                    chosenID = 0
                    chosenE = 0

                    ' chosenE and chosenID are reused here to count the attacker's theater-2
                    ' entries that were killed and those that were not. A tie, including having no
                    ' such entries, picks mayday over endofmission.
                    For cc_i = 0 To cc.ICounter
                        If cc.IList(cc_i).IAttacker = 1 Then
                            If game.Data.SFTypeObj(cc.IList(cc_i).ISFType).Theater = 2 Then
                                If cc.IList(cc_i).IKilled > 0 Then
                                    chosenE = chosenE + 1
                                Else
                                    chosenID = chosenID + 1
                                End If
                            End If
                        End If
                    Next

                    If chosenE >= chosenID Then
                        Dim maydayRandom As Random

                        maydayRandom = New Random(winLeader)
                        chosenID = maydayRandom.Next(1, 3)


                        bb = game.AppPath & "sound/air/voiceovers/mayday" & chosenID.ToString & ".wav"
                    Else
                        Dim endMissionRandom As Random

                        endMissionRandom = New Random(winLeader)
                        chosenID = endMissionRandom.Next(1, 3)


                        bb = game.AppPath & "sound/air/voiceovers/endofmission" & chosenID.ToString & ".wav"
                    End If
                    If game.AIRunning = False And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                        SoundMod.PlayAWave(bb, game.EditObj, False, 0)
                    End If
                End If
            Else

                ' Other combat types play a battlewon clip (1 to 10) when BattleEnded is 1, and a
                ' battlelost clip (1 to 6) otherwise.
                If cc.BattleEnded = 1 Then


                    If winLeader > -1 Then
                        Dim wonRandom As Random
                        wonRandom = New Random(winLeader)
                        chosenID = wonRandom.Next(1, 11)

                        If dd = 2 Then
                            bb = game.AppPath & "sound/voiceovers_female" & femaleVoiceSet.ToString & "/battlewon" & chosenID.ToString & ".ogg"
                        Else
                            bb = game.AppPath & "sound/voiceovers/battlewon" & chosenID.ToString & ".wav"
                        End If

                        If game.AIRunning = False And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                            SoundMod.PlayAWave(bb, game.EditObj, False, 0)
                        End If
                    End If
                Else
                    If winLeader > -1 Then

                        Dim lostRandom As Random
                        lostRandom = New Random(winLeader)
                        chosenID = lostRandom.Next(1, 7)
                        If dd = 2 Then
                            bb = game.AppPath & "sound/voiceovers_female" & femaleVoiceSet.ToString & "/battlelost" & chosenID.ToString & ".ogg"
                        Else
                            bb = game.AppPath & "sound/voiceovers/battlelost" & chosenID.ToString & ".wav"
                        End If

                        If game.AIRunning = False And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                            SoundMod.PlayAWave(bb, game.EditObj, False, 0)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    Sub EndBattleCall(ByRef cc As CombatClass, ByVal game As GameClass)
        Dim slotCorpusM As Integer, slotAdditiveH As Integer
        Dim slotCorpusH As Integer, slotAdditiveM As Integer
        Dim slotExtraM As Integer, slotExtraH As Integer

        Dim sfIdx As Integer, combatUnitNr As Integer
        Dim sfType As Integer, pm As Integer

        ' The six SF type variable slots are offsets from rule variable 407 in three pairs: +5 and
        ' +9, +0 and +7, +2 and +8. The first of each pair is the id matched against unit item
        ' ids, and the second is an amount per subformation.
        slotAdditiveM = CInt(game.Data.RuleVar(407)) + 5
        slotAdditiveH = CInt(game.Data.RuleVar(407)) + 9
        slotCorpusM = CInt(game.Data.RuleVar(407)) + 0
        slotCorpusH = CInt(game.Data.RuleVar(407)) + 7
        slotExtraM = CInt(game.Data.RuleVar(407)) + 2
        slotExtraH = CInt(game.Data.RuleVar(407)) + 8

        Dim cc_i As Integer, cc_count As Integer

        ' Only units not marked dead in the combat get their items capped.
        For cc_i = 0 To cc.UCounter
            If cc.UList(cc_i).UDead = 0 Then
                combatUnitNr = cc.UList(cc_i).UNr

                Dim itemLimits As SimpleList
                itemLimits = New SimpleList

                ' Each subformation whose type has a positive amount in a pair adds an entry for
                ' that pair's id, weighted by the amount times the subformation's Qty; 3
                ' subformations with an amount of 2 give 6.
                For cc_count = 0 To game.Data.UnitObj(combatUnitNr).SFCount
                    sfIdx = game.Data.UnitObj(combatUnitNr).SFList(cc_count)
                    sfType = game.Data.SFObj(sfIdx).Type
                    If game.Data.SFTypeObj(sfType).SFTypeVar(slotAdditiveH) > 0 Then
                        itemLimits.AddWeight(game.Data.SFTypeObj(sfType).SFTypeVar(slotAdditiveM), game.Data.SFTypeObj(sfType).SFTypeVar(slotAdditiveH) * game.Data.SFObj(sfIdx).Qty, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If game.Data.SFTypeObj(sfType).SFTypeVar(slotCorpusH) > 0 Then
                        itemLimits.AddWeight(game.Data.SFTypeObj(sfType).SFTypeVar(slotCorpusM), game.Data.SFTypeObj(sfType).SFTypeVar(slotCorpusH) * game.Data.SFObj(sfIdx).Qty, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If game.Data.SFTypeObj(sfType).SFTypeVar(slotExtraH) > 0 Then
                        itemLimits.AddWeight(game.Data.SFTypeObj(sfType).SFTypeVar(slotExtraM), game.Data.SFTypeObj(sfType).SFTypeVar(slotExtraH) * game.Data.SFObj(sfIdx).Qty, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next

                If game.Data.UnitObj(combatUnitNr).Historical > -1 Then
                    ' For units with a historical entry of type below 8, any item weight above
                    ' itemLimits's figure for that id is lowered to it.
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(combatUnitNr).Historical).Type < 8 Then
                        For cc_count = 0 To game.Data.UnitObj(combatUnitNr).items.list.Counter

                            pm = itemLimits.FindWeight(game.Data.UnitObj(combatUnitNr).items.list.Id(cc_count), -1, -1, -1, -1, -1)

                            If game.Data.UnitObj(combatUnitNr).items.list.Weight(cc_count) > pm Then
                                game.Data.UnitObj(combatUnitNr).items.list.Weight(cc_count) = pm
                            End If

                        Next
                    End If
                End If


            End If
        Next

        Dim highestFeatNr As Integer

        ' Feat counters are changed only when the feats table slot is set.
        If slotUnitFeats > -1 Then

            Dim unitHis As Integer


            highestFeatNr = game.Data.StringListObj(slotUnitFeats).GetHighestValue(0, False)

            For cc_i = 0 To cc.UCounter
                combatUnitNr = cc.UList(cc_i).UNr

                unitHis = game.Data.UnitObj(combatUnitNr).Historical

                ' For each combat entry of this unit that has a feat start above 0 and a non-empty
                ' feat list, historical variable 100 + IunitFeatStart drops by 1 in four cases:
                ' the first feat id is below 1, IunitFeatDeadRound is set, the entry capitulated,
                ' or IKilled is above 0.
                For cc_count = 0 To cc.ICounter
                    If cc.IList(cc_count).IUnr = combatUnitNr Then
                        If IsNothing(cc.IList(cc_count).IunitFeat) = False Then
                            If cc.IList(cc_count).IunitFeatStart > 0 And cc.IList(cc_count).IunitFeat.Counter > -1 Then
                                If cc.IList(cc_count).IunitFeat.Id(0) < 1 Or cc.IList(cc_count).IunitFeatDeadRound > 0 Or cc.IList(cc_count).ICapitulate Or cc.IList(cc_count).IKilled > 0 Then
                                    pm = game.Data.HistoricalUnitObj(unitHis).GiveHisVarValue(100 + cc.IList(cc_count).IunitFeatStart)
                                    pm = pm - 1
                                    game.Data.HistoricalUnitObj(unitHis).SetHisVarValue(100 + cc.IList(cc_count).IunitFeatStart, pm)
                                End If
                            End If
                        End If
                    End If

                Next
            Next
        End If

        ' Helper_RemoveExcessUnitFeats runs for every unit in the combat, dead or alive, after the
        ' counters above have changed.
        For cc_i = 0 To cc.UCounter
            game.EventRelatedObj.Helper_RemoveExcessUnitFeats(cc.UList(cc_i).UNr)
        Next

        Dim modelNr As Integer, sizeLevel As Integer
        Dim cachedC As Integer, cachedA As Integer, cachedPop As Integer, targetValue As Integer, growthStep As Integer

        ' Each MODL entry with a positive id grows one cell of its model in both the clean and the
        ' additive table: the row whose column 1 is 7, column 2. sizeLevel is the rounded square
        ' root of the weight, capped at 10, so a weight of 50 gives 7 steps and 200 gives 10.
        For cc_i = 0 To MODL.Counter
            modelNr = MODL.Id(cc_i)
            If modelNr > 0 Then
                sizeLevel = CInt(Math.Sqrt(MODL.Weight(cc_i)))
                If sizeLevel > 10 Then
                    sizeLevel = 10
                End If
                If sizeLevel > 0 Then
                    cachedC = CInt(Val(game.Data.StringListObj(slotModelsClean).GetData2(0, modelNr, 1, 7, 2)))
                    cachedA = CInt(Val(game.Data.StringListObj(slotModelsAdditive).GetData2(0, modelNr, 1, 7, 2)))
                    cachedPop = CInt(Val(game.Data.StringListObj(slotModels).GetData(0, modelNr, 4)))

                    ' The target is 120 plus ten per point in the model's column 4. Only the clean
                    ' value is measured against it, and the additive value rises by the same
                    ' steps.
                    targetValue = 120 + (cachedPop * 10)

                    ' A gap over 40 always adds 1, while a gap of 1 to 40 needs two draws that are
                    ' both under the gap, so a gap of 20 succeeds one time in four; at or above
                    ' the target nothing changes.
                    For growthStep = 1 To sizeLevel
                        cc_count = targetValue - cachedC
                        If cc_count > 40 Then
                            cachedC = cachedC + 1
                            cachedA = cachedA + 1
                        ElseIf cc_count > 0 Then
                            If DrawMod.RandyNumber.Next(0, 40) < cc_count Then
                                If DrawMod.RandyNumber.Next(0, 40) < cc_count Then
                                    cachedC = cachedC + 1
                                    cachedA = cachedA + 1
                                End If
                            End If
                        End If
                    Next
                    game.Data.StringListObj(slotModelsClean).SetData2(0, modelNr, 1, 7, 2, cachedC, False)
                    game.Data.StringListObj(slotModelsAdditive).SetData2(0, modelNr, 1, 7, 2, cachedA, False)
                End If
            End If
        Next

    End Sub

End Class
