' Applies commander and unit-feat effects at the start of each combat round and supplies several
' small combat hooks. StartCombatRound first walks each active individual's HQ chain to find its
' commanders, raising morale and collecting supply statistics, unit-type counts and weighted
' leader candidates; it then applies phase-11 behaviour-table rows to each individual's feats and
' logs the results through cc.AddReport; in round 1 for a human player it turns the collected
' statistics into one voiceover file. IndividualCombatCall_HasNoEarlyCombatRoundPenalties reads
' the same behaviour table, but for phase-5 rows, to shrink a startup penalty percentage.
' UnitCombatCall_AvoidPanic and UnitAirBridgeBonus share a direct-HQ commander lookup followed by
' a CachedSkillRoll check, while NumberOfMods and GetModName describe the modifier list shown in
' the UI. Randomness comes from DrawMod.RandyNumber, except for the voiceover generators, which
' are seeded with the leader id.
Partial Public Class CustomCombatCalls

    'determines what happens at start of each combat round, which modifiers are given, which mods are stored in SL (simplelist)
    Public Sub StartCombatRound(ByRef cc As CombatClass, game As GameClass, combatRound As Integer)
        ' StartCombatRound works in three stages over cc.IList entries 0 to cc.ICounter. A first
        ' pass finds each active individual's commanders, raises morale and gathers statistics for
        ' the acting regime. A second pass applies phase-11 unit feat effects and writes reports.
        ' Finally, in round 1 and only for a human-controlled turn, one voiceover is chosen.
        ' Locals h1 to h4, count, infantryCount, tankCount and the local SL are filled in the
        ' first pass and feed the voiceover stage.
        Dim individualCounter As Integer
        Dim unr As Integer
        Dim historicalId As Integer
        Dim regimeId As Integer
        Dim count As Integer
        Dim h1, h2, h3 As Integer

        'Dim aircraft effectiveness
        Dim h4 As Integer
        Dim topCorpsHisId As Integer = -1
        Dim ownHisId As Integer = -1

        'Dim topHqHisId dimens
        Dim topHqHisId As Integer = -1

        'Dim individuals as counters
        Dim i, i2, i3 As Integer
        Dim infantryCount, tankCount As Integer
        'Dim dim factors
        Dim fx1, fx2, fx3 As Integer
        ' The local SL collects candidate leader character ids for the voiceover, weighted 100 for
        ' a top HQ commander and 10 for a corps commander; it is separate from Me.SL, which the
        ' morale step updates.
        Dim SL As New SimpleList
        Dim SL0r As Integer
        Dim SL0c As Integer
        Dim currentRowFeature, currentRowBehaviour, attackModeFlag, defenseModeFlag, phaseCode, targetUnitGroup, th11, effectCode, th2 As Integer
        Dim currentNameFeature As String
        Dim th1 As String
        Dim applyEffect, individualOut As Boolean
        Dim featNr As Integer


        For individualCounter = 0 To cc.ICounter
            Dim unitnr As Integer = cc.IList(individualCounter).IUnr
            ' An individual with any positive IRetreat, IKilled or IRetreated counts as out and is
            ' skipped for the whole first pass, so it neither gains morale nor counts toward the
            ' voiceover statistics.
            Dim UnitDead = False

            'dead units do not give bonusses
            If cc.IList(individualCounter).IRetreat > 0 Then UnitDead = True
            If cc.IList(individualCounter).IKilled > 0 Then UnitDead = True
            If cc.IList(individualCounter).IRetreated > 0 Then UnitDead = True

            If UnitDead = False Then


                'get HQ's
                historicalId = game.Data.UnitObj(unitnr).Historical
                regimeId = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(individualCounter).IUnr).Regime).id
                If historicalId > -1 Then
                    ownHisId = game.Data.HistoricalUnitObj(historicalId).ID
                End If

                ' Both ids are reset for each individual, so a commander found for the previous
                ' individual cannot carry over when this chain has no matching HQ.
                topHqHisId = -1
                topCorpsHisId = -1
                ' The walk starts at the unit itself and follows UnitObj.HQ until -1. Each
                ' matching HQ overwrites the earlier one, so the ids end up holding the type-8 HQ
                ' and the type-5-or-more (other than 8) HQ found furthest up the chain.
                Dim ILoop1 As Integer = unitnr
                While ILoop1 > -1
                    historicalId = game.Data.UnitObj(ILoop1).Historical
                    If game.Data.UnitObj(ILoop1).IsHQ = True Then
                        'if so, set BHQ for that civ
                        If game.Data.HistoricalUnitObj(historicalId).Type = 8 Then
                            topCorpsHisId = game.Data.HistoricalUnitObj(historicalId).ID
                        ElseIf game.Data.HistoricalUnitObj(historicalId).Type >= 5 Then
                            topHqHisId = game.Data.HistoricalUnitObj(historicalId).ID
                        End If
                    End If
                    'loop up the chain of command until there is no HQ unit left
                    ILoop1 = game.Data.UnitObj(ILoop1).HQ
                End While

                'Some counters to keep count of number of individuals; for later averaging
                fx1 = game.EventRelatedObj.Helper_GetCharacterId(regimeId, 3, topHqHisId, -1, slotChar)
                ' fx1 is the character returned for the top HQ (second argument 3) and fx2 the one
                ' for the corps HQ (second argument 4); a value of -1 is treated below as no
                ' character.
                fx2 = game.EventRelatedObj.Helper_GetCharacterId(regimeId, 4, topCorpsHisId, -1, slotChar)

                ' Statistics and leader candidates come only from individuals of the regime whose
                ' turn it is; the morale step further down runs for every active individual
                ' whatever its side.
                If regimeId = game.Data.RegimeObj(game.Data.Turn).id Then
                    ' Fuel and ammo modifiers are summed as whole percents (a mod of 0.75 adds
                    ' 75), with h4 and h2 counting the entries so the voiceover stage can average
                    ' them.
                    h3 += CInt(cc.IList(individualCounter).ILisFuelMod * 100)
                    h4 += 1
                    h1 += CInt(cc.IList(individualCounter).ILisAmmoMod * 100)
                    h2 += 1
                    count += 1
                    If game.Data.SFTypeObj(cc.IList(individualCounter).ISFType).UnitGroup = 3 Then
                        tankCount += 1
                    End If
                    If game.Data.SFTypeObj(cc.IList(individualCounter).ISFType).UnitGroup = 2 Then
                        infantryCount += 1
                    End If
                    ' FindNr keeps duplicates out, so each character enters SL once with the
                    ' weight of the first role it was seen in; a character who is top HQ for one
                    ' individual and corps commander for another keeps whichever weight was added
                    ' first.
                    If fx1 > -1 And (SL.FindNr(fx1, -1, -1, -1, -1, -1) = -1) Then
                        SL.Add(fx1, 100, 0, 0, 0, 0, 0, True, False)
                    End If
                    If fx2 > -1 And (SL.FindNr(fx2, -1, -1, -1, -1, -1) = -1) Then
                        SL.Add(fx2, 10, 0, 0, 0, 0, 0, True, False)
                    End If
                End If

                If fx1 > -1 Then

                    'MORALE effects due to HQ Command
                    i = CachedSkillRoll(game, fx1, 11)
                    ' UhqPow acts as a percent chance: Next(0, 100) yields 0 to 99, so a UhqPow of
                    ' 70 passes on 70 of 100 draws and a value of 100 or more always passes.
                    If cc.UList(cc.IList(individualCounter).IUlistNr).UhqPow > DrawMod.RandyNumber.Next(0, 100) Then
                        ' Me.SL records the commander under code 11 with weight 1 whenever the HQ
                        ' power roll passes, even if no morale is gained below.
                        Me.SL.AddWeight(fx1, 1, 11, 0, 0, 0, 0, True, True, False)

                        i2 = game.Data.SFObj(cc.IList(individualCounter).ISFNr).Mor

                        ' Morale only moves toward the SF's base Mor and never past it. For
                        ' example, IMor 48, base 50 and a skill value of 210 gives 52, which the
                        ' cap brings back to 50; a skill value of 100 or less adds nothing.
                        If cc.IList(individualCounter).IMor < i2 Then
                            If i > 200 Then
                                cc.IList(individualCounter).IMor += 4
                            ElseIf i > 150 Then
                                cc.IList(individualCounter).IMor += 2
                            ElseIf i > 100 Then
                                cc.IList(individualCounter).IMor += 1
                            End If
                            If cc.IList(individualCounter).IMor > i2 Then cc.IList(individualCounter).IMor = i2
                        End If

                    End If

                End If
            End If
        Next

        For individualCounter = 0 To cc.ICounter
            ' A missing feat list is replaced with an empty SimpleList so the feat loop below can
            ' read Counter without a null check.
            If IsNothing(cc.IList(individualCounter).IunitFeat) = True Then
                cc.IList(individualCounter).IunitFeat = New SimpleList
            End If

            'now loop through all unit feats, to see if any of them have an effect on the unit which is not bound to reports in the 'combat post battle reports' sub
            unr = 0
            fx1 = -1
            ' report holds the text for one feat; it is cleared before each feat so at most one
            ' report is sent per feat.
            Dim report As String = ""

            'loop through all unitfeats
            For featNr = 0 To cc.IList(individualCounter).IunitFeat.Counter
                report = ""
                If cc.IList(individualCounter).IunitFeat.Id(featNr) > 0 Then
                    ' Data1 of the feat entry is resolved through FindISlot to an IList slot, and
                    ' the feat is ignored while that slot's individual is killed, retreated or
                    ' retreating.
                    If cc.IList(cc.FindISlot(cc.IList(individualCounter).IunitFeat.Data1(featNr))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(individualCounter).IunitFeat.Data1(featNr))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(individualCounter).IunitFeat.Data1(featNr))).IRetreat = 0 Then
                        currentRowFeature = cc.IList(individualCounter).IunitFeat.Id(featNr)
                        currentNameFeature = game.Data.StringListObj(slotUnitFeats).GetData(0, currentRowFeature, 2)

                        'loop statlist unitfeatures
                        For n = 0 To game.Data.StringListObj(slotBehaviour).Length
                            effectCode = Val(game.Data.StringListObj(slotBehaviour).Data(n, 0))
                            currentRowBehaviour = Val(game.Data.StringListObj(slotBehaviour).Data(n, 1))
                            'is it this feature?
                            If currentRowBehaviour = currentRowFeature Then
                                attackModeFlag = Val(game.Data.StringListObj(slotBehaviour).Data(n, 3))
                                defenseModeFlag = Val(game.Data.StringListObj(slotBehaviour).Data(n, 4))
                                phaseCode = Val(game.Data.StringListObj(slotBehaviour).Data(n, 5))
                                targetUnitGroup = Val(game.Data.StringListObj(slotBehaviour).Data(n, 6))
                                th11 = Val(game.Data.StringListObj(slotBehaviour).Data(n, 7))
                                th1 = game.Data.StringListObj(slotBehaviour).Data(n, th2)
                                fx2 = Val(game.Data.StringListObj(slotBehaviour).Data(n, 8))
                                fx3 = Val(game.Data.StringListObj(slotBehaviour).Data(n, 9))
                                applyEffect = False

                                'the unit feats which have effect DURING a combatround


                                'check whether reasons present to continue with effects of this particular feature
                                If cc.CombatType = 1 And attackModeFlag = 1 Then applyEffect = True
                                If cc.CombatType = 3 And defenseModeFlag = 1 Then applyEffect = True
                                If defenseModeFlag = 1 And cc.game.Data.SFTypeObj(cc.IList(individualCounter).ISFType).ArtRange > 0 Then applyEffect = True
                                ' The gates combine as follows: combat type 1 with the attack
                                ' flag, combat type 3 with the defence flag, or the defence flag
                                ' with an artillery range above 0 switches the effect on. Only
                                ' rows with phase code 11 then survive, and an individual that is
                                ' itself out turns every effect off.
                                If phaseCode <> 11 Then applyEffect = False
                                individualOut = False
                                If cc.IList(individualCounter).IRetreat > 0 Then individualOut = True
                                If cc.IList(individualCounter).IKilled > 0 Then individualOut = True
                                If cc.IList(individualCounter).IRetreated > 0 Then individualOut = True
                                If individualOut = True Then applyEffect = False

                                If applyEffect = True Then



                                    ' Digging In only helps non-attackers. It raises IEntrench
                                    ' toward the SF's CurrentEntrench by at most column 8: with
                                    ' CurrentEntrench 60, IEntrench 45 and column 8 at 10 the
                                    ' individual gains 10, and with IEntrench 55 it gains 5.
                                    If effectCode = 17 AndAlso cc.IList(individualCounter).IAttacker <> 1 Then 'this is Digging In
                                        fx1 = game.Data.SFObj(cc.IList(individualCounter).ISFNr).CurrentEntrench
                                        i2 = cc.IList(individualCounter).IEntrench
                                        i = fx1 - i2
                                        If i > 0 Then
                                            i = Math.Min(i, fx2)
                                            report = currentNameFeature + " restored " + i.ToString + " entrenchment points."
                                            cc.IList(individualCounter).IEntrench += i
                                        End If
                                    End If

                                    ' A breakthrough is rolled only while IBreakTrough is below 1,
                                    ' so once a round number of 1 or more is stored the feat stops
                                    ' rolling. Column 7 is the percent chance; a value of 30
                                    ' succeeds when Next(0, 100) returns 0 to 29.
                                    If effectCode = 26 Then 'Breakthrough
                                        i2 = cc.IList(individualCounter).IBreakTrough
                                        If i2 < 1 Then
                                            report = currentNameFeature + " gives " + th11.ToString + "% chance on a breakthrough. "
                                            If DrawMod.RandyNumber.Next(0, 100) < th11 Then
                                                report = report + "Succes!"
                                                cc.IList(individualCounter).IBreakTrough = combatRound
                                            Else
                                                report = report + "Failed."
                                            End If

                                        End If

                                    End If

                                    ' Same capped restoration as Digging In, but for morale: IMor
                                    ' rises toward the SF's base Mor by at most column 8 per
                                    ' matching row.
                                    If effectCode = 22 Then 'Morale restoration
                                        fx1 = game.Data.SFObj(cc.IList(individualCounter).ISFNr).Mor
                                        i2 = cc.IList(individualCounter).IMor
                                        i = fx1 - i2
                                        If i > 0 Then
                                            i = Math.Min(i, fx2)
                                            report = currentNameFeature + " restored " + i.ToString + " morale points."
                                            cc.IList(individualCounter).IMor += i
                                        End If
                                    End If


                                    ' Readiness version of the same pattern, raising IRdn toward
                                    ' the SF's Rdn by at most column 8.
                                    If effectCode = 5 Then 'Readiness restoration (doctrines)
                                        fx1 = game.Data.SFObj(cc.IList(individualCounter).ISFNr).Rdn
                                        i2 = cc.IList(individualCounter).IRdn
                                        i = fx1 - i2
                                        If i > 0 Then
                                            i = Math.Min(i, fx2)
                                            report = currentNameFeature + " restored " + i.ToString + " readiness points."
                                            cc.IList(individualCounter).IRdn += i
                                        End If
                                    End If

                                    'DISCIPLINE effects due to Lead by Example feat
                                    If effectCode = 29 And cc.UList(cc.IList(individualCounter).IUlistNr).URetreat < 1 Then
                                        ' Lead by Example needs the feat holder's unit not to be
                                        ' retreating (URetreat below 1). It works on the other
                                        ' individuals of the same unit (same IUnr, this one
                                        ' excluded): retreating ones become candidates to be
                                        ' punished and still-fighting ones candidates for a boost.
                                        Dim DisciplineIdList As New SimpleList
                                        Dim DisciplineWeightList As New SimpleList
                                        Dim DisciplineWeights As Integer
                                        Dim DisciplineSum As Integer
                                        For i2 = 0 To cc.ICounter
                                            If cc.IList(i2).IUnr = cc.IList(individualCounter).IUnr And Not individualCounter = i2 Then
                                                ' Each candidate's weight is (AttackPower(0) +
                                                ' AttackPower(3)) times max(1, rounded
                                                ' HitPoints(0)/25) times Attacks. That value is then
                                                ' drawn at random between a third of it plus 1 and
                                                ' its full size, and divided by 10 with a floor of
                                                ' 1. Example: powers 20 and 10, 50 hit points and 2
                                                ' attacks give 30 x 2 x 2 = 120; a draw between 41
                                                ' and 120, say 90, gives a final weight of 9.
                                                DisciplineWeights = game.Data.SFTypeObj(cc.IList(i2).ISFType).AttackPower(0)
                                                DisciplineWeights += (game.Data.SFTypeObj(cc.IList(i2).ISFType).AttackPower(3))
                                                DisciplineWeights = DisciplineWeights * Math.Max(1, CInt(game.Data.SFTypeObj(cc.IList(i2).ISFType).HitPoints(0) / 25))
                                                DisciplineWeights = DisciplineWeights * game.Data.SFTypeObj(cc.IList(i2).ISFType).Attacks
                                                DisciplineWeights = DrawMod.RandyNumber.Next(CInt(DisciplineWeights / 3) + 1, DisciplineWeights + 1)
                                                DisciplineWeights = Math.Max(1, CInt(DisciplineWeights / 10))

                                                ' Individuals that are retreating but not yet
                                                ' retreated or killed get double weight in
                                                ' DisciplineIdList. Individuals neither retreating
                                                ' nor killed go to DisciplineWeightList, weighted by
                                                ' missing morale: with weight 9, one at IMor 40 gets
                                                ' 540 and one at IMor 100 gets 0.
                                                If cc.IList(i2).IRetreated < 1 And cc.IList(i2).IRetreat > 0 Then
                                                    'retreating units
                                                    If cc.IList(i2).IKilled < 1 Then
                                                        DisciplineIdList.Add(i2, 2 * DisciplineWeights, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                ElseIf cc.IList(i2).IRetreat < 1 And cc.IList(i2).IKilled < 1 Then
                                                    DisciplineWeightList.Add(i2, ((100 - cc.IList(i2).IMor)) * DisciplineWeights, 0, 0, 0, 0, 0, True, False)
                                                End If
                                            End If
                                        Next

                                        ' Nothing happens unless both lists have entries, since
                                        ' the effect needs both someone to punish and someone to
                                        ' encourage.
                                        If DisciplineIdList.Counter > -1 And DisciplineWeightList.Counter > -1 Then
                                            ' After sorting, the entry at index 0 is the one
                                            ' punished. Its experience is halved, reduced by 10
                                            ' and floored at 0, so 30 becomes 5 and 16 becomes 0.
                                            DisciplineIdList.SortHighSpeed()
                                            fx1 = DisciplineIdList.Id(0)
                                            report = currentNameFeature + " killed leadership of our own #" + fx1.ToString + " individual to instill discipline, readiness and morale on troops still fighting: "
                                            cc.IList(fx1).IXp = cc.IList(fx1).IXp / 2
                                            cc.IList(fx1).IXp -= 10
                                            If 0 > cc.IList(fx1).IXp Then cc.IList(fx1).IXp = 0
                                            i3 = 0
                                            ' Up to column 9 picks are drawn by weight from the
                                            ' fighting individuals, and each pick is removed from
                                            ' the list. Each picked individual gains column 8 in
                                            ' both morale and readiness, capped at 100, and is
                                            ' named in the report; fewer are boosted if the list
                                            ' runs out.
                                            For i = 1 To fx3
                                                If DisciplineWeightList.Counter > -1 Then
                                                    i2 = DisciplineWeightList.GetRandomIdbasedOnWeight()
                                                    DisciplineWeightList.Remove(i2)
                                                    If i2 > -1 Then
                                                        i3 += 1
                                                        cc.IList(i2).IMor += fx2
                                                        cc.IList(i2).IRdn += fx2
                                                        If 100 < cc.IList(i2).IMor Then cc.IList(i2).IMor = 100
                                                        If 100 < cc.IList(i2).IRdn Then cc.IList(i2).IRdn = 100
                                                        If i3 > 1 Then report = report + ", "
                                                        report = report + "#" + i2.ToString
                                                    End If
                                                End If
                                            Next
                                            ' i3 counts the individuals actually boosted; when it
                                            ' is 0 the sentence ends with "none."
                                            If i3 > 0 Then report = report + "." Else report = report + "none."
                                        End If
                                    End If


                                    'end of things that impact DURING combat round

                                End If

                            End If


                        Next
                    End If

                    ' Effects assign report with "=", so when several behaviour rows of one feat
                    ' produce text only the last one is reported. The id passed is 10000 plus the
                    ' individual's IList index, and the round is taken from cc.CombatRound, while
                    ' a breakthrough stores the combatRound parameter.
                    If report.Length > 0 Then cc.AddReport(0, currentNameFeature + " effect", report, 10000 + individualCounter, cc.CombatRound, Nothing)
                End If
            Next


        Next

        '#### Play a leader related sfx


        If cc.CombatRound = 1 AndAlso (Not game.AIRunning And game.Data.RegimeObj(game.Data.Turn).AI = False And cc.dontUseSfx = False) Then
            'EVENT CALL FOR VOICEOVER IN COMBAT
            Dim leadernr As Integer = -1
            ' The speaking leader is drawn from SL by weight, so a top HQ commander (weight 100)
            ' is ten times as likely as a corps commander (weight 10) per entry; with an empty SL
            ' no sound plays.
            If SL.Counter > -1 Then
                leadernr = SL.GetRandomIdbasedOnWeight()
            End If
            If leadernr > -1 Then
                ' Infantry flavour is forced in combat type 3; otherwise its chance is half the
                ' infantry share. With count 10 and infantryCount 6, CInt(3) = 3 gives a 3 in 10
                ' chance, and tank flavour uses tankCount the same way.
                Dim infant As Boolean = False
                If cc.CombatType = 3 Then infant = True
                If DrawMod.RandyNumber.Next(1, count + 1) <= CInt(infantryCount / 2) Then infant = True
                Dim tank As Boolean = False
                If DrawMod.RandyNumber.Next(1, count + 1) <= CInt(tankCount / 2) Then tank = True

                'first define if leader pokes his nose in ammo, fuel,  deployment or cunning or not
                h1 = h1 / h2
                ' SL only gains entries inside the acting-regime branch, which also increments h2
                ' and h4, so once a leader was drawn both counts are at least 1. After these two
                ' lines, h1 and h3 hold the average ammo and fuel mods in percent.
                h3 = h3 / h4
                Dim fuel As Boolean = False
                Dim ammo As Boolean = False
                Dim con As Boolean = False
                ' Low averages make the leader comment on supplies: an average ammo mod of 60
                ' triggers when the draw from 50 to 84 is above 60. The coin flip that follows
                ' then clears both flags half the time.
                If h1 < DrawMod.RandyNumber.Next(50, 85) Then ammo = True
                If h3 < DrawMod.RandyNumber.Next(50, 85) Then fuel = True
                If DrawMod.RandyNumber.Next(0, 100) < 50 Then ammo = False : fuel = False


                ' con is set when ConcentricBonus beats a draw from 40 to 119, so a bonus of 120
                ' or more always wins and one of 40 or less never does.
                If cc.ConcentricBonus > DrawMod.RandyNumber.Next(40, 120) Then con = True
                Dim air As Boolean = False
                If cc.CombatType = 1 Then air = True
                Dim deception As Boolean = False
                ' Combat-type overrides: type 11 switches to deception and drops supply talk, and
                ' type 3 drops fuel. When both infantry and tank are set, type 3 keeps infantry
                ' while every other type keeps tank.
                If cc.CombatType = 11 Then deception = True : fuel = False : ammo = False
                If cc.CombatType = 3 Then fuel = False
                If infant = True And tank = True Then
                    If cc.CombatType = 3 Then tank = False Else infant = False
                End If
                Dim airrecon As Boolean = False
                ' Air reconnaissance (type 13 unless CombatType2 is 16) and airstrike (type 5) use
                ' fixed files and take precedence over every other choice.
                If cc.CombatType = 13 And cc.CombatType2 <> 16 Then airrecon = True
                Dim airstrike As Boolean = False
                If cc.CombatType = 5 Then airstrike = True
                'define voiceover used
                '1. define character voiceover

                Dim SS2 As New Random(leadernr)

                Dim strFile As String = ""
                Dim VoiceLanguage As Integer = 1
                ' Column 15 of the leader's character row selects the language. Value 2 uses the
                ' .ogg files in the female folder for voiceSetNr; any other value uses the .wav
                ' files in the shared folder.
                If leadernr > -1 Then VoiceLanguage = Val(game.Data.StringListObj(slotChar).GetData(0, leadernr, 15))

                Dim voiceSetNr As Integer = 1
                Dim SS22 As New Random(leadernr)
                voiceSetNr = SS22.Next(1, 5)
                If airrecon = True Then
                    strFile = game.AppPath + "sound/air/voiceovers/airrecon.wav"

                ElseIf airstrike = True Then
                    strFile = game.AppPath + "sound/air/voiceovers/airstrike.wav"

                Else


                    ' The first true flag wins, in the order concentric, ammo, fuel, deception,
                    ' infantry, tank, then general. Random.Next excludes its upper bound, so clips
                    ' run 1–2 for concentric and fuel, 1–7 for surprise, 1–6 for fire, 1–4 for
                    ' tank and 1–12 for general, while ammo always uses clip 1.
                    If con = True Then
                        i = SS2.Next(1, 3)
                        If VoiceLanguage = 2 Then
                            strFile = game.AppPath + "sound/voiceovers_female" + voiceSetNr.ToString + "/concentric" + i.ToString + ".ogg"
                        Else
                            strFile = game.AppPath + "sound/voiceovers/concentric" + i.ToString + ".wav"
                        End If
                    ElseIf ammo = True Then
                        i = 1
                        If VoiceLanguage = 2 Then
                            strFile = game.AppPath + "sound/voiceovers_female" + voiceSetNr.ToString + "/ammo" + i.ToString + ".ogg"
                        Else
                            strFile = game.AppPath + "sound/voiceovers/ammo" + i.ToString + ".wav"
                        End If
                    ElseIf fuel = True Then
                        i = SS2.Next(1, 3)
                        If VoiceLanguage = 2 Then
                            strFile = game.AppPath + "sound/voiceovers_female" + voiceSetNr.ToString + "/fuel" + i.ToString + ".ogg"
                        Else
                            strFile = game.AppPath + "sound/voiceovers/fuel" + i.ToString + ".wav"
                        End If
                    ElseIf deception = True Then
                        i = SS2.Next(1, 8)
                        If VoiceLanguage = 2 Then
                            strFile = game.AppPath + "sound/voiceovers_female" + voiceSetNr.ToString + "/surprise" + i.ToString + ".ogg"
                        Else
                            strFile = game.AppPath + "sound/voiceovers/surprise" + i.ToString + ".wav"
                        End If
                    ElseIf infant = True Then
                        i = SS2.Next(1, 7)
                        If VoiceLanguage = 2 Then
                            strFile = game.AppPath + "sound/voiceovers_female" + voiceSetNr.ToString + "/fire" + i.ToString + ".ogg"
                        Else
                            strFile = game.AppPath + "sound/voiceovers/fire" + i.ToString + ".wav"
                        End If
                    ElseIf tank = True Then
                        i = SS2.Next(1, 5)
                        If VoiceLanguage = 2 Then
                            strFile = game.AppPath + "sound/voiceovers_female" + voiceSetNr.ToString + "/tank" + i.ToString + ".ogg"
                        Else
                            strFile = game.AppPath + "sound/voiceovers/tank" + i.ToString + ".wav"
                        End If
                    Else
                        i = SS2.Next(1, 13)
                        If VoiceLanguage = 2 Then
                            strFile = game.AppPath + "sound/voiceovers_female" + voiceSetNr.ToString + "/general" + i.ToString + ".ogg"
                        Else
                            strFile = game.AppPath + "sound/voiceovers/general" + i.ToString + ".wav"
                        End If
                    End If


                End If

                If strFile.Length > 0 Then PlayAWave(strFile, game.EditObj, False, 0)
            End If

        End If


    End Sub


    ''' <summary>
    ''' GetModName gives numbers 1 to 16 ground mod names and 17 to 23 air mod names, so this count
    ''' decides whether the air entries are included.
    ''' </summary>
    Public Function NumberOfMods() As Integer
        'choose the amount of unit feat mods present in this UI (defined by counter 0-...)
        If airEnabled = True Then
            Return 23
        Else
            Return 16
        End If
    End Function

    ''' <summary>
    ''' Any number without a name here, 0 included, reaches the end of the function and returns
    ''' Nothing, the default for a String function with no Return.
    ''' </summary>
    Public Function GetModName(nr As Integer) As String
        'choose the names related to unitfeat mods with numbers as given in statlist unit feats skin, column 1
        'if 0 then feat is not present in UI checklist

        If nr = 1 Then Return "Skill Tank Tactics"
        If nr = 2 Then Return "Skill Gun Tactics"
        If nr = 3 Then Return "Skill Infantry Tactics"
        If nr = 6 Then Return "Skill Offensive Tactics"
        If nr = 7 Then Return "Skill Defensive Tactics"
        If nr = 8 Then Return "Skill Operational Command"
        If nr = 9 Then Return "Skill High Command"
        If nr = 10 Then Return "Posture Combat Bonus"
        If nr = 11 Then Return "Profile Combat Bonus"
        If nr = 12 Then Return "Unit Feat Mod"
        If nr = 14 Then Return "Weapon Matrix Mod"
        If nr = 15 Then Return "Callibre Matrix Mod"
        If nr = 13 Then Return "Skill Deception"
        If nr = 4 Then Return "Skill Escape Artist"
        If nr = 5 Then Return "Skill Demolitions"
        If nr = 17 Then Return "Air Combat Range"
        If nr = 18 Then Return "Dogfight Modifier"
        If nr = 19 Then Return "Skill Air Tactics"
        If nr = 20 Then Return "Skill Air Intercepts"
        If nr = 21 Then Return "Skill Air Offensive"
        If nr = 22 Then Return "Skill Ground Attack"
        If nr = 23 Then Return "Skill Anti-Air Tactics"
        If nr = 16 Then Return "Mines Bonus"
    End Function

    ''' <summary>
    ''' Returns the share, in percent, of the battle startup penalty that still applies, starting
    ''' from 100. It returns 0 at once when the direct HQ's variable 30 is negative. s9 receives the
    ''' text of the last reducing feat.
    ''' </summary>
    Public Function IndividualCombatCall_HasNoEarlyCombatRoundPenalties(ByRef cc As CombatClass, game As GameClass, attnr As Integer, defnr As Integer, isCounterAttack As Boolean, ByRef s9 As String) As Integer
        Dim h1 As Integer
        Dim historicalId As Integer
        Dim regimeId As Integer
        Dim attackerHisId As Integer = -1
        Dim directHqHistorical As Integer = -1
        Dim h3 As Integer
        Dim lahti As Integer
        Dim defenderSfType As Integer = cc.IList(defnr).ISFType
        Dim unitgroupid As Integer = game.Data.SFTypeObj(defenderSfType).UnitGroup
        Dim percentage As Integer
        Dim behaviourRow As Integer
        Dim lahtispecval2 As Integer
        Dim IEsplit As Integer
        Dim currentRowFeature, currentRowBehaviour, currentNameBehaviour, preAttackMode, preDefenseMode, prePhaseCode, preTargetGroup, th11, iu, th2, th3, th4, th5, th6, th7, th8, th9, th10, th14 As Integer
        Dim currentNameFeature As String
        Dim th1 As String
        Dim applyStartEffect, dimca As Boolean
        Dim startEffectCode, startEffectVal1, startEffectVal2 As Integer

        percentage = 100

        'CONSIDER THE ORDERS OF LAHTI AND BHQ
        Dim unr As Integer = cc.IList(attnr).IUnr
        historicalId = game.Data.UnitObj(unr).Historical
        regimeId = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(attnr).IUnr).Regime).id
        If historicalId > -1 Then
            attackerHisId = game.Data.HistoricalUnitObj(historicalId).ID
        End If

        ' Only the direct HQ is consulted here, not the whole chain as in StartCombatRound; a unit
        ' without an HQ, or whose HQ has no historical, skips the variable-30 check.
        If game.Data.UnitObj(unr).HQ > -1 Then
            If game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Historical > -1 Then
                directHqHistorical = game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Historical
            End If
        End If

        'CONSIDER THE MOVEMENT ORDERS GIVEN TO THE CIV OF THE UNIT HISTORIC BYHQ
        If directHqHistorical > -1 Then
            h3 = game.Data.HistoricalUnitObj(directHqHistorical).GiveHisVarValue(30)
            ' directHqHistorical is a historical index of the direct HQ. A negative variable 30 there returns
            ' 0 at once, before any feat is checked.
            If h3 < 0 Then Return 0
        End If

        Dim passNr, featIdx As Integer
        ' Pass 1 reads the attacker's feats with the defender as opponent, and pass 2 reads the
        ' defender's feats with the attacker as opponent. setNr2 is the side whose UnitGroup a
        ' row's target group must match.
        For passNr = 1 To 2
            'this is for the attacker and defender
            Dim setNr, setNr2 As Integer
            setNr = -1
            setNr2 = -1
            If passNr = 1 Then setNr = attnr : setNr2 = defnr
            If passNr = 2 Then setNr = defnr : setNr2 = attnr
            If Not IsNothing(cc.IList(setNr).IunitFeat) Then
                For featIdx = 0 To cc.IList(setNr).IunitFeat.Counter
                    Dim currentrow1, currentrow2 As Integer
                    'loop through all unitfeats
                    If cc.IList(setNr).IunitFeat.Id(featIdx) > 0 Then
                        ' As in StartCombatRound, a feat counts only while the slot found from its
                        ' Data1 is not killed, retreated or retreating.
                        If cc.IList(cc.FindISlot(cc.IList(setNr).IunitFeat.Data1(featIdx))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(setNr).IunitFeat.Data1(featIdx))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(setNr).IunitFeat.Data1(featIdx))).IRetreat = 0 Then
                            currentrow1 = cc.IList(setNr).IunitFeat.Id(featIdx)
                            currentNameFeature = game.Data.StringListObj(slotUnitFeats).GetData(0, currentrow1, 2)

                            'loop statlist unitfeatures
                            For behaviourRow = 0 To game.Data.StringListObj(slotBehaviour).Length
                                startEffectCode = Val(game.Data.StringListObj(slotBehaviour).Data(behaviourRow, 0))
                                currentrow2 = Val(game.Data.StringListObj(slotBehaviour).Data(behaviourRow, 1))
                                'is it this feature?
                                If currentrow2 = currentrow1 Then
                                    preAttackMode = Val(game.Data.StringListObj(slotBehaviour).Data(behaviourRow, 3))
                                    preDefenseMode = Val(game.Data.StringListObj(slotBehaviour).Data(behaviourRow, 4))
                                    prePhaseCode = Val(game.Data.StringListObj(slotBehaviour).Data(behaviourRow, 5))
                                    preTargetGroup = Val(game.Data.StringListObj(slotBehaviour).Data(behaviourRow, 6))
                                    th11 = Val(game.Data.StringListObj(slotBehaviour).Data(behaviourRow, 7))
                                    th1 = game.Data.StringListObj(slotBehaviour).Data(behaviourRow, th2)
                                    startEffectVal1 = Val(game.Data.StringListObj(slotBehaviour).Data(behaviourRow, 8))
                                    startEffectVal2 = Val(game.Data.StringListObj(slotBehaviour).Data(behaviourRow, 9))
                                    applyStartEffect = False

                                    'check whether reasons present to continue with effects of this particular feature
                                    If cc.CombatType = 1 And preAttackMode = 1 Then applyStartEffect = True
                                    If cc.CombatType = 3 And preDefenseMode = 1 Then applyStartEffect = True
                                    If preDefenseMode = 1 And cc.game.Data.SFTypeObj(cc.IList(setNr).ISFType).ArtRange > 0 Then applyStartEffect = True
                                    ' Only phase-5 rows act here (StartCombatRound uses phase 11),
                                    ' and a target group of -1 matches any opponent.
                                    If prePhaseCode <> 5 Then applyStartEffect = False
                                    If preTargetGroup > -1 And preTargetGroup <> game.Data.SFTypeObj(cc.IList(setNr2).ISFType).UnitGroup Then applyStartEffect = False


                                    'the unit feats which have effect BEFORE a combatround
                                    If applyStartEffect = True Then

                                        ' Effect 1 applies only when the feat holder is the
                                        ' attacker, so in pass 2 it is skipped unless attnr equals
                                        ' defnr. Each match cuts the remaining percentage by
                                        ' column 7 percent: 100 with 25 gives 75, and a second
                                        ' match of 20 gives 75 - 15 = 60.
                                        If startEffectCode = 1 AndAlso setNr = attnr Then
                                            percentage -= CInt(percentage * th11 / 100)
                                            s9 = currentNameFeature + " diminished battle startup penalty with " + th11.ToString + "%."
                                        End If

                                    End If
                                End If
                            Next
                        End If
                    End If
                Next featIdx
            End If
        Next passNr
        Return percentage
    End Function
    ''' <summary>
    ''' Gives the unit's direct HQ commander a chance to stop a panic, returning 1 with a message in
    ''' s9, otherwise 0. The HQ counts only if it is an HQ unit whose historical type is 5 or more,
    ''' and its ID must be above 0.
    ''' </summary>
    Public Function UnitCombatCall_AvoidPanic(game As GameClass, unr As Integer, ByRef s9 As String) As Integer
        Dim historicalId As Integer
        Dim regimeId As Integer
        Dim unithisid As Integer = -1
        Dim hqhisid As Integer = -1
        Dim hqunr As Integer
        historicalId = game.Data.UnitObj(unr).Historical
        regimeId = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).id
        If historicalId > -1 Then
            unithisid = game.Data.HistoricalUnitObj(historicalId).ID
        End If
        hqunr = game.Data.UnitObj(unr).HQ
        If hqunr > -1 Then
            Dim hqhistorical As Integer = game.Data.UnitObj(hqunr).Historical
            If game.Data.UnitObj(hqunr).IsHQ = True Then
                If game.Data.HistoricalUnitObj(hqhistorical).Type >= 5 Then hqhisid = game.Data.HistoricalUnitObj(hqhistorical).ID
            End If
        End If
        If hqhisid > 0 Then
            Dim commanderCharId As Integer
            ' The commander's character id is read from the slotChar list through GetData2, keyed
            ' on the HQ's historical ID; a result of 0 or less means no commander and no save.
            commanderCharId = Val(game.Data.StringListObj(slotChar).GetData2(6, 3, 7, hqhisid, 0))
            If commanderCharId > 0 Then
                ' Gethqpow serves as a percent chance for the commander to act; skill 16 must then
                ' roll 100 or more for the save to succeed.
                If game.HandyFunctionsObj.Gethqpow(hqunr, False) > DrawMod.RandyNumber.Next(0, 100) Then
                    Dim skillRoll As Integer = CachedSkillRoll(game, commanderCharId, 16)
                    If skillRoll >= 100 Then

                        s9 = "Operational Commander managed to avoid the unit panicking by succesfull Against the Odds roll."
                        Return 1
                    End If
                End If
            End If
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Uses the same direct-HQ and commander lookup as UnitCombatCall_AvoidPanic, but with skill
    ''' 55, and returns how far the roll exceeds 100. A roll of 130 returns 30. A roll of 100 or
    ''' less, a failed HQ power draw or a missing commander all return 0.
    ''' </summary>
    Public Function UnitAirBridgeBonus(game As GameClass, unr As Integer) As Integer
        Dim historicalId As Integer
        Dim regimeId As Integer
        Dim unithisid As Integer = -1
        Dim hqhisid As Integer = -1
        Dim hqunr As Integer
        historicalId = game.Data.UnitObj(unr).Historical
        regimeId = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).id
        If historicalId > -1 Then
            unithisid = game.Data.HistoricalUnitObj(historicalId).ID
        End If
        hqunr = game.Data.UnitObj(unr).HQ
        If hqunr > -1 Then
            Dim hqhistorical As Integer = game.Data.UnitObj(hqunr).Historical
            If game.Data.UnitObj(hqunr).IsHQ = True Then
                If game.Data.HistoricalUnitObj(hqhistorical).Type >= 5 Then hqhisid = game.Data.HistoricalUnitObj(hqhistorical).ID
            End If
        End If
        If hqhisid > 0 Then
            Dim hqCommanderId As Integer
            hqCommanderId = Val(game.Data.StringListObj(slotChar).GetData2(6, 3, 7, hqhisid, 0))
            If hqCommanderId > 0 Then
                If game.HandyFunctionsObj.Gethqpow(hqunr, False) > DrawMod.RandyNumber.Next(0, 100) Then
                    Dim airBridgeRoll As Integer = CachedSkillRoll(game, hqCommanderId, 55)
                    If airBridgeRoll > 100 Then
                        Return airBridgeRoll - 100

                    End If
                End If
            End If
        End If
        Return 0
    End Function

End Class
