' Adjusts a single combat attack value according to a selector, modNr, and returns the adjusted
' value while appending explanation text to s9. Some steps run on every call. The attacker's HQ
' chain is walked to find its senior commanders. The feat list of each side is then scanned, which
' can set a skill modifier. Leader skill rolls follow, using character ids cached on the
' attacker's UList entry. After that, only the blocks matching modNr run. Some of these change
' shared combat state (entrenchment, readiness, feats) and record percentage gains in the
' class-level logs SL, logLeaderBonus and otherBonus.
Partial Public Class CustomCombatCalls

    ''' <summary>
    ''' attnr and defnr index cc.IList. The result is attval after every block whose modNr test
    ''' matches. Because each block compares against one modNr value, the leader skill blocks apply
    ''' at most one skill per call. s9 is ByRef, and several branches append to it so the caller
    ''' receives the combat messages. Calls with modNr 12 also mutate cc entries: defender
    ''' entrenchment, attacker readiness and feat ids. Repeated calls therefore see the results of
    ''' earlier ones.
    ''' </summary>
    Public Function IndividualCombatCall_AttValModder(ByVal modNr As Integer, ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByVal attval As Single, ByRef s9 As String) As Single
        Dim HisUnr2 As Integer = -1
        Dim OwnHisUnr As Integer = -1
        Dim i, ii, HisId2, UnitFeatId, data1, data2, data3, data4, data5, data6 As Integer
        Dim text As String
        Dim rand1, rand2 As Integer
        Dim s As Integer
        Dim a, b, c, d, e, f, g, m As Integer
        Dim ok As Boolean
        Dim CharId1, CharId2, loopx, armyLeaderGain, vv, maxlevel, findfeat As Integer
        Dim modSkill As Integer
        Dim unitnam, unitfeatn, skilltext As String
        Dim ug, ugattacker, ugdefender, absdifat2, foundec, leadid As Integer
        Dim HisUnr As Integer = -1
        Dim sng1, sng2 As Single
        Dim ugmult As Integer
        ' Stays -1 until a leader block resets it to 0. Only a value above 0 causes a leader bonus
        ' to be logged.
        Dim usedSkillNr As Integer = -1
        Dim initializevalue2 As Integer = -1
        Dim leaderBonus As Integer = -1
        Dim tempstring As String


        ' Attacker's unit group. The skill tests for modNr 1, 2 and 3 read it, and the
        ' officer-quality block reassigns it.
        ug = game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup
        ' The HQ walk below starts at the attacker's own unit, so that unit is tested too if it is
        ' itself an HQ.
        leadid = cc.IList(attnr).IUnr

        HisId2 = game.Data.UnitObj(leadid).Historical
        ' Attacker's regime id. It is passed to Helper_GetCharacterId when the leader ids are
        ' first resolved. It is reused as scratch only in the fatigue and supply blocks, which
        ' come after that use.
        rand1 = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(attnr).IUnr).Regime).id
        If HisId2 > -1 Then
            OwnHisUnr = game.Data.HistoricalUnitObj(HisId2).ID
        End If

        rand2 = Val(game.Data.StringListObj(slotRegimes).GetData(0, rand1, 1))
        ok = False
        If HisId2 > -1 AndAlso game.Data.HistoricalUnitObj(HisId2).GiveHisVarValue(11) > 0 Then ok = True
        If CInt(Val(game.Data.StringListObj(slotRegimes).GetData(0, rand1, 1))) > 1 Then ok = True

        ' Climbs from the unit to each successive HQ until HQ is -1. Each matching HQ overwrites
        ' the previous match, so HisUnr2 and HisUnr end up holding the IDs of the highest matching
        ' HQs on the chain, or -1 if none matched.
        While leadid > -1
            Dim temphis, temphtype As Integer
            temphis = game.Data.UnitObj(leadid).Historical
            ' Only HQ units are examined. The loop reads HistoricalUnitObj(temphis) for them, so
            ' it expects each HQ on the chain to carry a historical record.
            If game.Data.UnitObj(leadid).IsHQ Then
                temphtype = game.Data.HistoricalUnitObj(temphis).Type
                ' Because of the ElseIf, a type-8 HQ sets only HisUnr2 and never HisUnr. Any type
                ' of 5 or higher other than 8 sets HisUnr.
                If temphtype = 8 Then
                    'President
                    HisUnr2 = game.Data.HistoricalUnitObj(temphis).ID
                ElseIf temphtype >= 5 Then
                    'Army commander and higher.
                    HisUnr = game.Data.HistoricalUnitObj(temphis).ID
                End If
            End If
            leadid = game.Data.UnitObj(leadid).HQ
        End While




        ' When the defender's type has SFTypeVar(82) above 0 and the attacker's regime is
        ' AI-controlled, the attack value doubles, for example from 40 to 80.
        If modNr = 12 Then
            If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 AndAlso cc.IList(attnr).IUnr > -1 AndAlso DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.UnitObj(cc.IList(attnr).IUnr).Regime).AI Then
                attval = attval * 2
            End If
        End If

        'Mines modifier
        If modNr = 16 AndAlso CInt(Val(game.Data.Designer)) >= 188 AndAlso (cc.IList(attnr).IAttacker = 0 And cc.DefenderRegime > 1 And isCounterAttack = True And cc.IList(attnr).TotalCounterAttackCount = 0) Then
            'No mine modier for successive counterattacks within a turn.
            Dim magR As Integer = Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 134, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2))
            ' The regime-tech list is queried for the defending regime at row key 134. The mine
            ' bonus exists only when that value is 100 or more.
            If magR >= 100 Then
                ' Both defender and attacker must be non-artillery (ArtRange below 1), theater 0,
                ' and not BackBench.
                If game.Data.SFTypeObj(cc.IList(defnr).ISFType).ArtRange < 1 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 0 And Not game.Data.SFTypeObj(cc.IList(defnr).ISFType).BackBench AndAlso (game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange < 1 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 0 And Not game.Data.SFTypeObj(cc.IList(attnr).ISFType).BackBench) Then
                    Dim AntiArmorAntiSoft As Integer = Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 135, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2))

                    ' Starts from the defender's hit points against the attacker's unit group.
                    Dim mineinf As Integer = game.Data.SFTypeObj(cc.IList(defnr).ISFType).HitPoints(game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup)
                    Dim fromAntiArmorAntiSoft As Integer = 0
                    ' With the second tech at 100 or more, the bonus is 20% of those hit points
                    ' with a floor of 150. For example, 1000 hit points give 200, while 500 give
                    ' 100, raised to 150. Without that tech the bonus is a flat 100.
                    If AntiArmorAntiSoft >= 100 Then
                        mineinf = CInt(mineinf * 0.2)
                        fromAntiArmorAntiSoft = Math.Max(150, mineinf)
                    Else
                        fromAntiArmorAntiSoft = 100
                    End If
                    ' Scaled by the attacker's ammo modifier, so a modifier of 0.5 halves the
                    ' bonus.
                    fromAntiArmorAntiSoft = CInt(fromAntiArmorAntiSoft * cc.IList(attnr).ILisAmmoMod)

                    Dim avgEntrench As Integer = game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(cc.IList(attnr).IUnr, cc.IList(attnr).ISFNr)
                    ' Scaled by the attacker's average entrenchment as a percentage and rounded
                    ' up. For example, 200 at 60 entrenchment gives 120. Zero entrenchment gives
                    ' 0, and then nothing is added.
                    fromAntiArmorAntiSoft = CInt(Math.Ceiling(fromAntiArmorAntiSoft * avgEntrench / 100))
                    If fromAntiArmorAntiSoft > 0 Then
                        attval = attval + fromAntiArmorAntiSoft
                        s9 &= "Mines help counter attack. +" & fromAntiArmorAntiSoft.ToString & " attack points."
                    End If

                End If
            End If
        End If

        ' SFTypeVar(8) values above 100000 are read as a string of decimal digits. The third digit
        ' is a trap multiplier for the attacking type, and the fourth is an amorphous level for
        ' the defending type.
        If modNr = 12 Then
            If cc.game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(82) > 0 Then
                If cc.game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(8) > 100000 Then
                    Dim indcritter As Integer = cc.IList(attnr).ISFType
                    If cc.game.Data.SFTypeObj(indcritter).SFTypeVar(8) > 0 Then
                        Dim ss As String = cc.game.Data.SFTypeObj(indcritter).SFTypeVar(8).ToString
                        ' Mid is 1-based. For SFTypeVar(8) = 1230000 the third character is "3".
                        Dim position As Integer = Val(Mid(ss, 3, 1))
                        If position > 0 Then
                            ' Traps act only in combat round 1 and only when the attacking entry
                            ' has IAttacker = 0. They add attval times the digit. For example,
                            ' digit 2 turns 40 into 40 + 80 = 120.
                            If cc.CombatRound = 1 And cc.IList(attnr).IAttacker = 0 Then
                                'traps attack bonus
                                Dim TAmod As Integer = CInt(attval * position)
                                s9 = s9 & "Traps set by critter adds " & TAmod.ToString & " attack points."
                                attval = attval + TAmod
                            End If
                        End If
                    End If

                End If
            End If
            If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 Then
                'Amorphous
                If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(8) > 100000 Then
                    Dim indcritter As Integer = cc.IList(defnr).ISFType
                    If cc.game.Data.SFTypeObj(indcritter).SFTypeVar(8) > 0 Then
                        Dim ss As String = cc.game.Data.SFTypeObj(indcritter).SFTypeVar(8).ToString
                        ' Fourth digit of the defending type's SFTypeVar(8).
                        Dim position As Integer = Val(Mid(ss, 4, 1))
                        'amorphous
                        If position > 0 Then
                            Dim atGunner As Integer = cc.IList(attnr).ISFType
                            Dim att As Integer
                            att = cc.game.Data.SFTypeObj(atGunner).AttackPower(cc.game.Data.SFTypeObj(indcritter).UnitGroup)
                            Dim def As Integer
                            def = cc.game.Data.SFTypeObj(indcritter).HitPoints(cc.game.Data.SFTypeObj(atGunner).UnitGroup)
                            ' The attack is negated only when the defender's hit points against
                            ' the attacker's group exceed the attacker's attack power against the
                            ' defender's group. The chance is then 50 + 10 × digit percent, so
                            ' digit 3 gives 80%. Next(0, 100) yields 0 to 99, so digits of 5 or
                            ' more always succeed.
                            If def > att And DrawMod.RandyNumber.Next(0, 100) < 50 + (position * 10) Then
                                s9 = s9 & "Amorphous feat of critter negates the attack."
                                attval = 0
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' vv is the skill bonus added to leader rolls, and modSkill is the skill it targets. While
        ' modSkill is -1, vv (0 by default) is added to every skill roll.
        vv = 0
        modSkill = -1

        ' Pass 1 applies the attacker's feats and pass 2 the defender's. indexcounter is always
        ' the opposing entry, and its unit group is checked against the behaviour row's filter.
        For loopx = 1 To 2
            Dim indexhere, indexcounter As Integer
            indexhere = -1
            indexcounter = -1
            If loopx = 1 Then
                indexhere = attnr
                indexcounter = defnr
            End If
            If loopx = 2 Then
                indexhere = defnr
                indexcounter = attnr

            End If
            If IsNothing(cc.IList(indexhere).IunitFeat) = False Then
                ' Counter is an inclusive upper index.
                For i = 0 To cc.IList(indexhere).IunitFeat.Counter
                    ' An Id of 0 marks an empty or destroyed feat slot. The trap-device branch
                    ' below sets ids to 0, and later passes then skip that slot.
                    If cc.IList(indexhere).IunitFeat.Id(i) > 0 Then
                        'this code makes sure that all feats that have a data value that points to a unit in the reserves or killed will not do anything any more. This means that having such a feat will not prevent the unit from being considered available in the combat.
                        Dim datatemp As Integer = cc.FindISlot(cc.IList(indexhere).IunitFeat.Data1(i))
                        If cc.IList(datatemp).IKilled = 0 And cc.IList(datatemp).IRetreated = 0 And cc.IList(datatemp).IRetreat = 0 Then


                            findfeat = cc.IList(indexhere).IunitFeat.Id(i)
                            ' Column 2 of the unit-feat list gives the feat name used in every
                            ' message.
                            unitfeatn = game.Data.StringListObj(slotUnitFeats).GetData(0, findfeat, 2)
                            ' Scans every behaviour row, 0 to Length inclusive. Column 1 must
                            ' equal the feat id, so a feat listed in several rows applies each row
                            ' in turn. Column 0 holds the behaviour code a.
                            For ii = 0 To game.Data.StringListObj(slotBehaviour).Length
                                a = Val(game.Data.StringListObj(slotBehaviour).Data(ii, 0))
                                b = Val(game.Data.StringListObj(slotBehaviour).Data(ii, 1))
                                If b = findfeat Then
                                    'only for our unit+feature combination
                                    c = Val(game.Data.StringListObj(slotBehaviour).Data(ii, 3))
                                    d = Val(game.Data.StringListObj(slotBehaviour).Data(ii, 4))
                                    e = Val(game.Data.StringListObj(slotBehaviour).Data(ii, 5))
                                    m = Val(game.Data.StringListObj(slotBehaviour).Data(ii, 6))
                                    data2 = Val(game.Data.StringListObj(slotBehaviour).Data(ii, 7))
                                    text = game.Data.StringListObj(slotBehaviour).Data(ii, 0)


                                    data4 = Val(game.Data.StringListObj(slotBehaviour).Data(ii, 8))
                                    data5 = Val(game.Data.StringListObj(slotBehaviour).Data(ii, 9))


                                    ' ok is recomputed for each row. For example, with CombatType
                                    ' 1, c = 1, e = 3 and m = -1 the row applies. Any e other than
                                    ' 1 or 3 blocks it, and a d of 1 also admits artillery
                                    ' (ArtRange above 0) whatever the combat type.
                                    ok = False
                                    If cc.CombatType = 1 And c = 1 Then ok = True
                                    If cc.CombatType = 3 And d = 1 Then ok = True
                                    If d = 1 And cc.game.Data.SFTypeObj(cc.IList(indexhere).ISFType).ArtRange > 0 Then ok = True
                                    If Not (e = 1 Or e = 3) Then ok = False
                                    If m > -1 And m <> game.Data.SFTypeObj(cc.IList(indexcounter).ISFType).UnitGroup Then
                                        ok = False
                                    End If
                                    If ok Then
                                        ' Only modNr 12 calls apply the direct feat effects below.
                                        ' Every other modNr reaches only the skill-modification
                                        ' branch.
                                        If modNr = 12 Then
                                            If a = 2 AndAlso indexhere = defnr Then
                                                'foil
                                                s9 &= "Defenders " & unitfeatn & " gives " & data2.ToString & "% chance to foil our attack. "
                                                ' Next(0, 100) gives 0 to 99, so data2 is the
                                                ' percent chance that the attack value becomes 0.
                                                If DrawMod.RandyNumber.Next(0, 100) < data2 Then
                                                    s9 &= "Succes!"
                                                    attval = 0
                                                Else
                                                    s9 &= "Failed."
                                                End If
                                            End If
                                            ' The cut is written to the defender's entry, so later
                                            ' calls in the same combat see the lower entrenchment.
                                            ' For example, 80 entrenchment with data2 = 25 loses
                                            ' 20 and keeps 60.
                                            If a = 16 AndAlso indexhere = attnr Then
                                                foundec = CInt(cc.IList(defnr).IEntrench * data2 / 100)

                                                cc.IList(defnr).IEntrench -= foundec
                                                s9 &= unitfeatn & " diminished targets entrenchment with " & foundec.ToString & "."
                                            End If
                                            ' The flat data2 bonus applies only to an attacking
                                            ' entry with IAttacker below 1, and only while the
                                            ' combat round is no higher than both data4 and data5.
                                            If a = 33 AndAlso (indexhere = attnr And cc.IList(attnr).IAttacker < 1 And data4 >= cc.CombatRound And cc.CombatRound <= data5) Then
                                                foundec = data2
                                                attval += foundec
                                                s9 &= unitfeatn & " adds " & foundec.ToString & " attack points."
                                            End If
                                            If a = 7 AndAlso indexhere = defnr Then
                                                ' Percentage reduction rounded by CInt. For example,
                                                ' 150 with data2 = 20 loses 30 and becomes 120.
                                                foundec = CInt(attval * data2 / 100)
                                                attval = attval - foundec
                                                s9 &= "Defenders " & unitfeatn & " diminished attackers attack with " & data2.ToString & "%."
                                            End If
                                            If a = 23 AndAlso indexhere = attnr Then
                                                s9 &= unitfeatn & " has " & data2.ToString & "% chance to make a succesfull attack. "
                                                If DrawMod.RandyNumber.Next(0, 100) < data2 Then
                                                    s9 &= "Succes. "
                                                    ' The damage is random from 0 to data4 - 1, because
                                                    ' Next excludes its upper bound. When data4 is 0 the
                                                    ' damage is 0.
                                                    foundec = DrawMod.RandyNumber.Next(0, data4)

                                                    s9 &= " Did " & foundec.ToString & " points of attack dammage."
                                                    attval = attval + foundec
                                                Else
                                                    s9 &= "Failure. "
                                                End If
                                                If data5 > 0 Then
                                                    'only with a certain chance, the feature disappears
                                                    If DrawMod.RandyNumber.Next(0, 100) < data5 Then
                                                        s9 &= " The " & unitfeatn & " was destroyed in the process."
                                                        cc.IList(attnr).IunitFeat.Id(i) = 0
                                                        'also record that the effect was done this round
                                                        cc.IList(attnr).IunitFeatDeadRound = cc.CombatRound
                                                    End If

                                                End If
                                            End If
                                            ' Experience is granted only for a non-counterattack
                                            ' by an entry with no attacks yet counted. data2 is
                                            ' passed to AddXp.
                                            If a = 13 AndAlso (indexhere = attnr And cc.IList(attnr).AttackCount < 1 And isCounterAttack = False) Then
                                                'You can only gain xp once per unit
                                                cc.AddXp(attnr, data2)
                                                s9 &= " The " & unitfeatn & " provided 10 experience gain chances."
                                            End If
                                            ' Applies when data5 is below 1 or the attacker's
                                            ' morale reaches data5. The percentage is applied
                                            ' before the flat amount. For example, 100 with data2
                                            ' = 10 and data4 = 5 becomes 110, then 115.
                                            If a = 25 AndAlso indexhere = attnr AndAlso (data5 < 1 Or data5 <= cc.IList(attnr).IMor) Then
                                                'lets you treat the ability as a moral booster
                                                If data2 > 0 Then
                                                    foundec = CInt(attval * data2 / 100)
                                                    attval += foundec
                                                    s9 = unitfeatn & " increased our attack with " & data2.ToString & "%. "
                                                End If
                                                If data4 > 0 Then
                                                    foundec = data4
                                                    attval += foundec
                                                    s9 &= unitfeatn & " increased our attack with +" & data4.ToString & " points."
                                                End If
                                            End If
                                            ' A flat data2 bonus that applies while the round is
                                            ' at most data4 and the defender type's SFTypeVar(42)
                                            ' is below data5.
                                            If a = 34 AndAlso indexhere = attnr AndAlso data4 >= cc.CombatRound AndAlso (game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(42) < data5) AndAlso data2 > 0 Then
                                                'Treat the ability as constant boost to attack.
                                                foundec = data2
                                                attval += foundec
                                                s9 = unitfeatn & " increased our attack with +" & data2.ToString & " points."
                                            End If
                                            If a = 15 Then
                                                'Rdn boosting attribute
                                                If indexhere = attnr Then
                                                    ' The target is data2 percent of the SF's base
                                                    ' readiness. Readiness is only ever raised. For
                                                    ' example, base 80 with data2 = 50 gives 40; a
                                                    ' current value of 25 becomes 40 and the message
                                                    ' reports 15.
                                                    foundec = CInt(game.Data.SFObj(cc.IList(attnr).ISFNr).Rdn * data2 / 100)
                                                    absdifat2 = foundec - cc.IList(attnr).IRdn

                                                    If cc.IList(attnr).IRdn < foundec Then
                                                        cc.IList(attnr).IRdn = foundec
                                                    End If
                                                    If absdifat2 > 0 Then
                                                        s9 = unitfeatn & " increased our readiness with " & absdifat2.ToString & "points back to " & data2.ToString & "% of original readiness."
                                                    End If
                                                End If
                                            End If
                                        Else
                                            'skill modification
                                            If a = 12 And indexhere = attnr Then
                                                If data2 > 0 Then
                                                    skilltext = "on skill '" & game.Data.StringListObj(slotSkillTypes).GetData(0, data2, 1) & "'"
                                                Else

                                                    skilltext = "on all skills."
                                                End If
                                                s9 &= unitfeatn & " gives a skill modification of " & data4.ToString & " points " & skilltext
                                                modSkill = data2
                                                vv = data4
                                            End If
                                        End If
                                    End If

                                End If

                            Next
                        End If
                    End If
                Next
            End If
        Next

        ' m is reused here, after the feat loop. It now holds the historical-unit index of the
        ' HisUnr commander, or -1 when no such HQ was found. The officer-quality block depends on
        ' it.
        m = -1
        If HisUnr > -1 Then
            m = game.HandyFunctionsObj.GetHistoricalUnitByID(HisUnr)
        End If
        Dim army_led, corp_led As Integer

        ' Utemp1 works as a per-UList cache flag. The first call resolves both character ids and
        ' stores them in Utemp2 and Utemp3. Later calls reuse them as long as Utemp1 stays
        ' nonzero, which avoids repeated lookups.
        If cc.UList(cc.IList(attnr).IUlistNr).Utemp1 = 0 Then
            army_led = game.EventRelatedObj.Helper_GetCharacterId(rand1, 3, HisUnr, -1, slotChar)
            corp_led = game.EventRelatedObj.Helper_GetCharacterId(rand1, 4, HisUnr2, -1, slotChar)

            cc.UList(cc.IList(attnr).IUlistNr).Utemp2 = army_led
            cc.UList(cc.IList(attnr).IUlistNr).Utemp3 = corp_led
            cc.UList(cc.IList(attnr).IUlistNr).Utemp1 = 1
        Else
            army_led = cc.UList(cc.IList(attnr).IUlistNr).Utemp2
            corp_led = cc.UList(cc.IList(attnr).IUlistNr).Utemp3
        End If
        ' The army-level leader acts only when its id is above 0 and UhqPow beats a roll of 0 to
        ' 99, so UhqPow 70 gives a 70% chance.
        If army_led > 0 And cc.UList(cc.IList(attnr).IUlistNr).UhqPow > DrawMod.RandyNumber.Next(0, 100) Then
            ' sng1 snapshots attval so the percentage gain can be measured and logged afterwards.
            sng1 = attval
            usedSkillNr = 0
            If airEnabled Then
                If modNr = 19 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then

                    ' Each skill block follows the same pattern. The cached roll gets vv added
                    ' when targeted, usage is recorded in SL, and a roll above 100 raises attval
                    ' by (roll − 100)% scaled by SKILLEFFECT. A roll of 130, for example, adds 30%
                    ' of attval times SKILLEFFECT. Rolls of 100 or less never lower attval.
                    foundec = CachedSkillRoll(game, army_led, 51)

                    If 51 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    SL.AddWeight(army_led, 1, 51, 0, 0, 0, 0, True, True, False)
                    If foundec > 100 Then
                        attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                    End If
                    usedSkillNr = 51
                End If
                ' Skill 52 applies only when the attacking entry has IAttacker = 0, and skill 53
                ' only when IAttacker = 1 and CombatType2 is not 16.
                If cc.IList(attnr).IAttacker = 0 Then
                    If modNr = 20 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then

                        foundec = CachedSkillRoll(game, army_led, 52)

                        If 52 = modSkill Or modSkill = -1 Then
                            foundec += vv
                        End If
                        SL.AddWeight(army_led, 1, 52, 0, 0, 0, 0, True, True, False)
                        If foundec > 100 Then
                            attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                        End If
                        usedSkillNr = 52
                    End If
                End If
                If cc.IList(attnr).IAttacker = 1 And cc.CombatType2 <> 16 Then
                    If modNr = 21 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then

                        foundec = CachedSkillRoll(game, army_led, 53)

                        If 53 = modSkill Or modSkill = -1 Then
                            foundec += vv
                        End If
                        SL.AddWeight(army_led, 1, 53, 0, 0, 0, 0, True, True, False)
                        If foundec > 100 Then
                            attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                        End If
                        usedSkillNr = 53

                    End If
                End If
                ' Skill 54 covers an air attacker against a non-air defender, and skill 56 covers
                ' the reverse.
                If modNr = 22 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater < 2 Then

                    foundec = CachedSkillRoll(game, army_led, 54)

                    If 54 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    SL.AddWeight(army_led, 1, 54, 0, 0, 0, 0, True, True, False)
                    If foundec > 100 Then
                        attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                    End If
                    usedSkillNr = 54
                End If
                If modNr = 23 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater < 2 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then

                    foundec = CachedSkillRoll(game, army_led, 56)

                    If 56 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    SL.AddWeight(army_led, 1, 56, 0, 0, 0, 0, True, True, False)
                    If foundec > 100 Then
                        attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                    End If
                    usedSkillNr = 56


                End If
            End If
            ' The ground skills below are considered only for attackers whose theater is below 2.
            If game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater < 2 Then
                If modNr = 8 Then

                    foundec = CachedSkillRoll(game, army_led, 24)

                    If 24 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    SL.AddWeight(army_led, 1, 24, 0, 0, 0, 0, True, True, False)
                    If foundec > 100 Then
                        attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                    End If
                    usedSkillNr = 24


                End If
                ' Skill 31 needs unit group 3 without artillery range. Skill 32 takes unit group
                ' 1, or unit group 3 with artillery range.
                If modNr = 1 And (ug = 3 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange < 1) Then

                    foundec = CachedSkillRoll(game, army_led, 31)

                    If 31 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    SL.AddWeight(army_led, 1, 31, 0, 0, 0, 0, True, True, False)
                    If foundec > 100 Then
                        attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                    End If
                    usedSkillNr = 31


                End If
                If modNr = 2 And (ug = 1 Or (ug = 3 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange > 0)) Then

                    foundec = CachedSkillRoll(game, army_led, 32)

                    If 32 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    SL.AddWeight(army_led, 1, 32, 0, 0, 0, 0, True, True, False)
                    If foundec > 100 Then
                        attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                    End If
                    usedSkillNr = 32


                End If

                If modNr = 13 And cc.IList(attnr).IAttacker = 0 Then

                    foundec = CachedSkillRoll(game, army_led, 4)

                    If 4 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    SL.AddWeight(army_led, 1, 4, 0, 0, 0, 0, True, True, False)
                    ' Unlike the other skills, skill 4 scales with the attacker's own entrenchment
                    ' and ignores SKILLEFFECT. For example, attval 200, entrenchment 50 and roll
                    ' 120 add 200 × 0.5 × 0.2 = 20.
                    foundec = foundec - 100
                    If foundec > 0 Then
                        attval += CInt(attval * (cc.IList(attnr).IEntrench / 100) * (foundec / 100))
                    End If
                    usedSkillNr = 4


                End If
                ' Skill 33 is limited to unit group 0, and skill 36 to attacking entries with
                ' IAttacker = 1.
                If modNr = 3 And ug = 0 Then

                    foundec = CachedSkillRoll(game, army_led, 33)

                    If 33 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    SL.AddWeight(army_led, 1, 33, 0, 0, 0, 0, True, True, False)
                    If foundec > 100 Then
                        attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                    End If
                    usedSkillNr = 33


                End If
                If modNr = 6 And cc.IList(attnr).IAttacker = 1 Then

                    foundec = CachedSkillRoll(game, army_led, 36)


                    If 36 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    SL.AddWeight(army_led, 1, 36, 0, 0, 0, 0, True, True, False)
                    If foundec > 100 Then
                        attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                    End If
                    usedSkillNr = 36

                End If
                If modNr = 5 And cc.IList(attnr).IAttacker = 1 Then

                    foundec = CachedSkillRoll(game, army_led, 23)

                    If 23 = modSkill Or modSkill = -1 Then
                        foundec += vv
                    End If
                    ' Skill 23 leaves attval alone and is recorded in SL only on rolls above 100.
                    ' Defender entrenchment drops by half the excess percentage and is clamped at
                    ' 0. For example, 60 entrenchment with roll 140 loses 60 × 40 / 200 = 12.
                    If foundec > 100 Then
                        foundec = foundec - 100
                        SL.AddWeight(army_led, 1, 23, 0, 0, 0, 0, True, True, False)


                        If cc.IList(defnr).IEntrench > 0 Then
                            absdifat2 = CInt(cc.IList(defnr).IEntrench * foundec / 200)
                            cc.IList(defnr).IEntrench -= absdifat2
                            If 0 > cc.IList(defnr).IEntrench Then cc.IList(defnr).IEntrench = 0
                        End If
                    End If
                    usedSkillNr = 23


                End If

            End If
            ' Percentage change since the snapshot, so 100 becoming 115 gives 15. The zero check
            ' avoids dividing by 0. For skill 23 the change is 0 because attval is untouched.
            If sng1 <> 0 Then foundec = CInt((attval - sng1) * 100 / sng1) Else foundec = 0
            If foundec > 0 Then
                armyLeaderGain = foundec
            End If

            ' logLeaderBonus is keyed by leader id and skill number. Weight accumulates the
            ' percentage gains and Data1 counts the uses, so the two together give the average
            ' gain per use.
            If sng1 > 0 AndAlso usedSkillNr > 0 Then
                leaderBonus = logLeaderBonus.FindNr(army_led, -1, usedSkillNr, -1, -1, -1)
                If leaderBonus > -1 Then
                    logLeaderBonus.Weight(leaderBonus) += foundec
                    logLeaderBonus.Data1(leaderBonus) += 1
                Else
                    logLeaderBonus.AddWeight(army_led, foundec, 1, usedSkillNr, 0, 0, 0, False, False, False)
                End If
            End If

        End If

        ' The corps-level leader needs no UhqPow roll. Only modNr 9, which uses skill 18, can
        ' change attval here, and usedSkillNr > 0 limits logging to that case.
        If corp_led > 0 Then
            sng2 = attval
            usedSkillNr = 0
            If modNr = 9 Then

                foundec = CachedSkillRoll(game, corp_led, 18)

                If 18 = modSkill Or modSkill = -1 Then
                    foundec += vv
                End If
                SL.AddWeight(corp_led, 1, 18, 0, 0, 0, 0, True, True, False)
                If foundec > 100 Then
                    attval += CSng(attval * (foundec - 100) / 100 * SKILLEFFECT)
                End If
                usedSkillNr = 18


            End If


            If sng2 > 0 Then
                ' Percentage gain since sng2, computed the same way as for the army leader.
                foundec = CInt((attval - sng2) * 100 / sng2)
                If usedSkillNr > 0 Then
                    leaderBonus = logLeaderBonus.FindNr(corp_led, -1, usedSkillNr, -1, -1, -1)
                    If leaderBonus > -1 Then
                        logLeaderBonus.Weight(leaderBonus) += foundec
                        logLeaderBonus.Data1(leaderBonus) += 1
                    Else
                        logLeaderBonus.AddWeight(corp_led, foundec, 1, usedSkillNr, 0, 0, 0, False, False, False)
                    End If
                End If
            End If

        End If

        If modNr = 10 Then
            'Officerquality
            sng1 = attval
            leadid = cc.IList(attnr).IUnr
            ' Officer quality needs the historical-unit index m resolved earlier. Without it the
            ' block leaves attval unchanged.
            If m > -1 Then
                'if commander has historical value
                If cc.AttackerRegime = game.Data.UnitObj(leadid).Regime Then
                    ug = game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup
                    If ug = 0 Or ug = 4 Then
                        foundec = game.Data.HistoricalUnitObj(m).GiveHisVarValue(22)
                        attval = attval * ((100 + foundec) / 100)
                    ElseIf ug = 1 Or ug = 6 Then
                        foundec = game.Data.HistoricalUnitObj(m).GiveHisVarValue(23)
                        attval = attval * ((100 + foundec) / 100)
                    ElseIf ug = 2 Or ug = 3 Then
                        foundec = game.Data.HistoricalUnitObj(m).GiveHisVarValue(24)
                        attval = attval * ((100 + foundec) / 100)
                    End If
                End If
                If cc.DefenderRegime = game.Data.UnitObj(leadid).Regime Then
                    ug = game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup
                    If ug = 0 Or ug = 4 Then
                        foundec = game.Data.HistoricalUnitObj(m).GiveHisVarValue(25)
                        attval = attval * ((100 + foundec) / 100)
                    ElseIf ug = 1 Or ug = 6 Then
                        foundec = game.Data.HistoricalUnitObj(m).GiveHisVarValue(26)
                        attval = attval * ((100 + foundec) / 100)
                    ElseIf ug = 2 Or ug = 3 Then
                        foundec = game.Data.HistoricalUnitObj(m).GiveHisVarValue(27)
                        attval = attval * ((100 + foundec) / 100)
                    End If
                End If
                'history variable 40

                foundec = game.Data.HistoricalUnitObj(m).GiveHisVarValue(40)
                ' Var 40 at 1 multiplies the attack of an IAttacker = 1 entry by
                ' cc.ConcentricBonus. At 2 it adds the attacker's morale lead as a percentage, so
                ' morale 70 against 50 gives ×1.2. A lead of zero or less is ignored.
                If foundec = 1 And cc.IList(attnr).IAttacker = 1 Then
                    'attacking with concentric attack
                    attval = attval * cc.ConcentricBonus
                End If
                If foundec = 2 Then
                    absdifat2 = cc.IList(attnr).IMor - cc.IList(defnr).IMor
                    If absdifat2 > 0 Then
                        attval = attval * ((100 + absdifat2) / 100)
                    End If
                End If
                If sng1 > 0 Then

                    foundec = CInt((attval - sng1) * 100 / sng1)


                    ' otherBonus is keyed by the IAttacker side with category 1. Weight sums the
                    ' percentage changes and Data1 counts them.
                    leaderBonus = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 1, -1, -1, -1)
                    If leaderBonus > -1 Then
                        otherBonus.Weight(leaderBonus) += foundec
                        otherBonus.Data1(leaderBonus) += 1
                    Else
                        otherBonus.AddWeight(cc.IList(attnr).IAttacker, foundec, 1, 1, 0, 0, 0, False, False, False)
                    End If


                End If
            End If
        End If

        If modNr = 11 Then
            'special racial properties
            sng1 = attval
            Dim regime As Integer = game.Data.UnitObj(cc.IList(attnr).IUnr).Regime
            Dim regimeid As Integer = game.Data.RegimeObj(regime).id
            ' The percentage bonus comes from the "combatBonus" key of the attacker regime in the
            ' regime-key list, so 15 turns 100 into 115.
            foundec = Val(game.Data.StringListObj(slotRegimeKey).GetData2(0, regimeid, 1, "combatBonus", 2))


            attval += attval * foundec / 100
            If sng1 > 0 Then

                absdifat2 = CInt((attval - sng1) * 100 / sng1)


                ' Logged under category 2 for the attacker's side. The fatigue and supply blocks
                ' also use category 2, so the three are summed together.
                leaderBonus = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 2, -1, -1, -1)
                If leaderBonus > -1 Then
                    otherBonus.Weight(leaderBonus) += absdifat2
                    otherBonus.Data1(leaderBonus) += 1
                Else
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, absdifat2, 1, 2, 0, 0, 0, False, False, False)
                End If


            End If
        End If

        ' Applies only when both sides are theater 2. Round 1 uses SFTypeVar(15) as a percentage
        ' and round 2 uses SFTypeVar(16). Other rounds keep 100, which leaves attval unchanged.
        If modNr = 17 AndAlso (game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2) Then
            'combat fatigue bonus
            sng1 = attval
            Dim regime As Integer = game.Data.UnitObj(cc.IList(attnr).IUnr).Regime
            Dim regimeid As Integer = game.Data.RegimeObj(regime).id
            rand1 = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(15)
            rand2 = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(16)
            Dim multiple As Integer = 100
            If cc.CombatRound = 1 Then
                multiple = rand1
            End If
            If cc.CombatRound = 2 Then
                multiple = rand2
            End If
            ' A negative setting is clamped to 0, which zeroes attval. Because of the multiple <>
            ' 0 test, that case is not logged.
            If multiple < 0 Then
                multiple = 0
            End If
            attval = attval * multiple / 100
            If sng1 > 0 And multiple <> 0 Then

                absdifat2 = CInt((attval - sng1) * 100 / sng1)

                leaderBonus = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 2, -1, -1, -1)
                If leaderBonus > -1 Then
                    otherBonus.Weight(leaderBonus) += absdifat2
                    otherBonus.Data1(leaderBonus) += 1
                Else
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, absdifat2, 1, 2, 0, 0, 0, False, False, False)
                End If


            End If
        End If
        If modNr = 18 AndAlso (game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2) Then
            'supply
            sng1 = attval
            Dim regime As Integer = game.Data.UnitObj(cc.IList(attnr).IUnr).Regime
            Dim regimeid As Integer = game.Data.RegimeObj(regime).id
            rand1 = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(13)
            rand2 = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(13)
            Dim ugmult2 As Single = 1
            a = rand1
            b = rand2

            ' Ratio of attacker to defender SFTypeVar(13). When the defender's value is 0 the
            ' ratio stays 1.
            If b <> 0 Then ugmult2 = a / b



            ' A ratio above 1 is first square-rooted. Round 1 then takes two more roots and round
            ' 2 one more. For example, 16 gives 4, then 1.414 in round 1, 2 in round 2, and 4
            ' later. Ratios below 1 skip the first root, so 0.25 becomes about 0.707 in round 1.
            If ugmult2 > 1 Then
                ugmult2 = CSng(Math.Sqrt(ugmult2))
            End If
            If cc.CombatRound = 1 Then
                ugmult2 = CSng(Math.Sqrt(ugmult2))
                ugmult2 = CSng(Math.Sqrt(ugmult2))
            End If
            If cc.CombatRound = 2 Then
                ugmult2 = CSng(Math.Sqrt(ugmult2))
            End If
            attval = attval * ugmult2
            If sng1 > 0 And ugmult2 <> 0 Then

                absdifat2 = CInt((attval - sng1) * 100 / sng1)
                leaderBonus = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 2, -1, -1, -1)
                If leaderBonus > -1 Then
                    otherBonus.Weight(leaderBonus) += absdifat2
                    otherBonus.Data1(leaderBonus) += 1
                Else
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, absdifat2, 1, 2, 0, 0, 0, False, False, False)
                End If


            End If
        End If


        ' A lookup on the attacker's SFTypeVar(37) class against the defender's SFTypeVar(38)
        ' class gives a percentage multiplier. For example, class 1 against class 3 gives 150, the
        ' only case above 100, while 0 against 2 gives 33. Pairs not listed keep 100.
        If modNr = 14 Then
            sng1 = attval
            rand1 = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(37)
            rand2 = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(38)
            ugmult = 100
            If rand1 = 0 Then
                If rand2 = 1 Then
                    ugmult = 66
                End If
                If rand2 = 2 Then
                    ugmult = 33
                End If
                If rand2 = 3 Then
                    ugmult = 66
                End If
            End If
            If rand1 = 1 Then
                If rand2 = 3 Then
                    ugmult = 150
                End If
                If rand2 = 4 Then
                    ugmult = 50
                End If
            End If
            If rand1 = 2 Then
                If rand2 = 3 Then
                    ugmult = 50
                End If
                If rand2 = 4 Then
                    ugmult = 33
                End If
            End If
            If rand1 = 3 Then
                If rand2 = 3 Then
                    ugmult = 25
                End If
                If rand2 = 4 Then
                    ugmult = 50
                End If
            End If
            If rand1 = 4 Then
                If rand2 = 3 Then
                    ugmult = 66
                End If
                If rand2 = 4 Then
                    ugmult = 75
                End If
            End If
            If rand1 = 5 Then
                If rand2 = 1 Then
                    ugmult = 50
                End If
                If rand2 = 2 Then
                    ugmult = 75
                End If
            End If
            attval = attval * ugmult / 100
            If sng1 > 0 Then

                absdifat2 = CInt((attval - sng1) * 100 / sng1)

                ' Logged under category 4 for the attacker's side.
                leaderBonus = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 4, -1, -1, -1)
                If leaderBonus > -1 Then
                    otherBonus.Weight(leaderBonus) += absdifat2
                    otherBonus.Data1(leaderBonus) += 1
                Else
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, absdifat2, 1, 4, 0, 0, 0, False, False, False)
                End If


            End If
        End If

        If modNr = 15 Then
            sng1 = attval
            rand1 = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(37)
            rand2 = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(38)
            ' The attacker's ammo entry comes from SFTypeVar(41). With airEnabled it is replaced
            ' by SFTypeVar(20) when that entry is below 1, or when the defender is theater 2 and
            ' SFTypeVar(20) is positive.
            s = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(41)
            If airEnabled AndAlso (s < 1 Or (game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(20) > 0)) Then
                'if the unit his baseamor value is less than 1 then take the default armor value
                s = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(20)
            End If
            ii = CInt(game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(42))
            ' a and b are column-1 values from the slotMM list, for the attacker's ammo entry and
            ' for the defender's armor entry taken from its SFTypeVar(42). a is floored at 1, and
            ' artillery's a is divided by 3 and rounded by CInt.
            a = Val(game.Data.StringListObj(slotMM).GetData(0, s, 1)) 'now we have the value of our own ammo type
            If a < 1 Then a = 1 'this is to prevent problems 
            If game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange > 0 Then a = CInt(a / 3) 'our artillery is treated as a unit with a third of the AP
            b = Val(game.Data.StringListObj(slotMM).GetData(0, ii, 1)) 'and now we have the value of our target's armor
            ugmult = 100
            ' No armor effect applies when the attacker class is 0 or 6 or the defender class is
            ' 4. Otherwise the ratio a/b is capped at 1. A ratio below 1 is moved 10% of the way
            ' toward 1, so 0.5 becomes 0.55 and the multiplier becomes 55. A b of 0 or less keeps
            ' 100.
            If rand1 <> 6 And rand1 <> 0 Then
                If rand2 <> 4 Then
                    'now for the actual effect of the gun on armor
                    sng2 = 1
                    If b > 0 Then
                        sng2 = a / b
                    End If
                    If sng2 > 10 Then sng2 = 10
                    If sng2 < 1 Then sng2 = CSng(sng2 + (1 - sng2) * 0.1)
                    If sng2 > 1 Then sng2 = 1
                    ugmult = CInt(100 * sng2)
                End If
            Else
                rand1 = rand1
            End If
            attval = attval * ugmult / 100
            If sng1 > 0 Then

                absdifat2 = CInt((attval - sng1) * 100 / sng1)
                ' Logged under category 5 for the attacker's side.
                leaderBonus = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 5, -1, -1, -1)
                If leaderBonus > -1 Then
                    otherBonus.Weight(leaderBonus) += absdifat2
                    otherBonus.Data1(leaderBonus) += 1
                Else
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, absdifat2, 1, 5, 0, 0, 0, False, False, False)
                End If


            End If
        End If

        ' The accumulated attval is returned, so the caller sees every adjustment whose conditions
        ' matched in this call.
        IndividualCombatCall_AttValModder = attval
    End Function



End Class
