' Computes per-element defence modifiers for a combat, applies first-attack-of-round side effects
' (recon, breakthrough, radiation), and answers two small hooks for feat names and lost units. The
' defence modifier walks the defending unit's HQ chain to find its leaders and caches them on the
' combat's unit list. It then scans active unit feats of both combatants against behaviour rows,
' and applies leader skill rolls, coatings and HQ posture to defval. Each bonus it applies is also
' added to a running log (logLeaderBonusDef or otherBonusDef) so totals can be reported later.
Option Strict Off
Option Explicit On

Partial Public Class CustomCombatCalls

    ''' <summary>
    ''' Returns the unit-feat text held in column 2 of the slotUnitFeats list for id, or the fixed
    ''' fallback "Unknown Unit Feat" when that text is empty.
    ''' </summary>
    Function GetUnitFeatName(ByVal game As GameClass, ByVal id As Integer) As String
        Dim uf As String

        uf = game.Data.StringListObj(slotUnitFeats).GetData(0, id, 2)
        If uf.Length < 1 Then uf = "Unknown Unit Feat"

        GetUnitFeatName = uf
    End Function

    ''' <summary>
    ''' Returns defval adjusted for modifier kind modNr and may append to s9 a reason string for the
    ''' change. Called once per modifier kind, so each modNr branch below acts alone and most
    ''' branches leave defval untouched when modNr does not match.
    ''' </summary>
    Function IndividualCombatCall_DefValModder(ByVal modNr As Integer, ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr2 As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByVal defval As Single, ByRef s9 As String) As Single
        Dim id As Integer
        Dim moNR1 As Integer
        Dim moNR2 As Integer
        Dim attackMode As Integer
        Dim defenseMode As Integer
        Dim radius As Integer
        Dim groupFilter As Integer
        Dim speciality As Integer
        Dim modifier As Integer
        Dim origVal As Single
        Dim origInt As Integer
        Dim commandoChar As Integer
        Dim featID As Integer

        Dim hunrid As Integer

        Dim i2 As Integer
        Dim x As Integer
        Dim x2 As Integer
        Dim unr As Integer
        Dim H2 As Integer
        Dim regime As Integer
        Dim unitGroup As Integer
        Dim stp As Integer
        Dim attack As Boolean
        Dim bonusChar As Integer
        Dim skillType As Integer
        Dim featName As String
        Dim x4 As String
        Dim localPTS As Integer
        Dim modificationType As Integer
        Dim modificationPTS As Integer
        Dim modificationHexType As Integer
        Dim modificationHexTypeValue As Integer
        Dim mmID As Integer
        Dim val1 As Integer
        Dim bonusEntry As Integer
        Dim hist1 As Integer
        Dim chainHisNr As Integer
        Dim defRegimeId As Integer
        Dim primaryHqHisNr As Integer

        'figure out the bonus for general, chief of staff and commando teams

        unitGroup = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup

        ' unr starts at the defending element's unit and is reused as the cursor for the HQ-chain
        ' walk below, so it ends at -1.
        unr = cc.IList(defnr).IUnr
        hist1 = game.Data.UnitObj(unr).Historical
        defRegimeId = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(defnr).IUnr).Regime).id
        Dim ownHistorical As Integer = -1
        Dim pryHQHistorical As Integer = -1
        Dim commandoHQHistorical As Integer = -1
        If hist1 > -1 Then ownHistorical = game.Data.HistoricalUnitObj(hist1).ID
        Dim FOturn As Boolean = False

        ' defHisObj stays Nothing when the unit has no historical record, which the AndAlso on the
        ' next line relies on.
        Dim defHisObj As HistoricalClass = If(hist1 > -1, game.Data.HistoricalUnitObj(hist1), Nothing)

        If defHisObj IsNot Nothing AndAlso defHisObj.GiveHisVarValue(11) > 0 Then FOturn = True
        If CInt(Val(game.Data.StringListObj(slotRegimes).GetData(0, defRegimeId, 1))) > 1 Then FOturn = True
        regime = CInt(Val(game.Data.StringListObj(slotRegimes).GetData(0, defRegimeId, 1)))


        ' A unit listed as its own HQ would make the chain walk below loop forever, so that link
        ' is cut to -1 first.
        If game.Data.UnitObj(unr).HQ = unr Then
            game.Data.UnitObj(unr).HQ = -1
        End If
        ' Walks up the HQ links to the top; because each higher HQ overwrites the earlier match,
        ' the highest type-8 HQ and the highest HQ of type 5 or more are the ones kept.
        Do While unr > -1
            chainHisNr = game.Data.UnitObj(unr).Historical
            If game.Data.UnitObj(unr).IsHQ Then
                If game.Data.HistoricalUnitObj(chainHisNr).Type = 8 Then
                    commandoHQHistorical = game.Data.HistoricalUnitObj(chainHisNr).ID
                ElseIf game.Data.HistoricalUnitObj(chainHisNr).Type >= 5 Then
                    pryHQHistorical = game.Data.HistoricalUnitObj(chainHisNr).ID
                End If
            End If
            unr = game.Data.UnitObj(unr).HQ
        Loop

        primaryHqHisNr = -1
        ' Converts the primary HQ's historical ID back into a HistoricalUnitObj index; stays -1
        ' when no such HQ exists, which disables the modNr 10 branch.
        If pryHQHistorical > -1 Then primaryHqHisNr = game.HandyFunctionsObj.GetHistoricalUnitByID(pryHQHistorical)

        ' Utemp1 works as a "leaders already looked up" flag on the unit-list entry. The first
        ' call stores both character IDs in Utemp2 and Utemp3, and every later call for the same
        ' entry reuses them.
        If cc.UList(cc.IList(defnr).IUlistNr).Utemp1 = 0 Then
            bonusChar = game.EventRelatedObj.Helper_GetCharacterId(defRegimeId, 3, pryHQHistorical, -1, slotChar)
            commandoChar = game.EventRelatedObj.Helper_GetCharacterId(defRegimeId, 4, commandoHQHistorical, -1, slotChar)
            cc.UList(cc.IList(defnr).IUlistNr).Utemp2 = bonusChar
            cc.UList(cc.IList(defnr).IUlistNr).Utemp3 = commandoChar
            cc.UList(cc.IList(defnr).IUlistNr).Utemp1 = 1
        Else
            bonusChar = cc.UList(cc.IList(defnr).IUlistNr).Utemp2
            commandoChar = cc.UList(cc.IList(defnr).IUlistNr).Utemp3
        End If

        ' speciality and skillType are filled only by a skill-modification feat (behaviour id 12).
        ' skillType -1 makes speciality apply to every skill roll below.
        speciality = 0
        skillType = -1

        'find certain unit characteristics
        For i2 = 1 To 2
            moNR1 = -1
            moNR2 = -1
            If i2 = 1 Then
                moNR1 = attnr2
                moNR2 = defnr
            End If
            If i2 = 2 Then
                moNR1 = defnr
                moNR2 = attnr2
            End If
            If Not IsNothing(cc.IList(moNR1).IunitFeat) Then
                ' Entries with Id 0 or less are skipped. A feat also counts only while the unit it
                ' comes from (Data1, resolved through FindISlot) is not killed, retreated or
                ' retreating.
                For x = 0 To cc.IList(moNR1).IunitFeat.Counter
                    If cc.IList(moNR1).IunitFeat.Id(x) > 0 Then
                        If cc.IList(cc.FindISlot(cc.IList(moNR1).IunitFeat.Data1(x))).IKilled = 0 And
                                cc.IList(cc.FindISlot(cc.IList(moNR1).IunitFeat.Data1(x))).IRetreated = 0 And
                                cc.IList(cc.FindISlot(cc.IList(moNR1).IunitFeat.Data1(x))).IRetreat = 0 Then


                            featID = cc.IList(moNR1).IunitFeat.Id(x)
                            featName = game.Data.StringListObj(slotUnitFeats).GetData(0, featID, 2)
                            ' Scans every behaviour row and keeps only those whose column 1 equals
                            ' the feat ID. Column 0 then picks which effect applies, and columns 3
                            ' to 9 hold the parameters read below.
                            For x2 = 0 To game.Data.StringListObj(slotBehaviour).Length
                                id = CInt(Val(game.Data.StringListObj(slotBehaviour).Data(x2, 0)))
                                stp = CInt(Val(game.Data.StringListObj(slotBehaviour).Data(x2, 1)))
                                If stp = featID Then
                                    attackMode = CInt(Val(game.Data.StringListObj(slotBehaviour).Data(x2, 3)))
                                    defenseMode = CInt(Val(game.Data.StringListObj(slotBehaviour).Data(x2, 4)))
                                    radius = CInt(Val(game.Data.StringListObj(slotBehaviour).Data(x2, 5)))
                                    groupFilter = CInt(Val(game.Data.StringListObj(slotBehaviour).Data(x2, 6)))
                                    modifier = CInt(Val(game.Data.StringListObj(slotBehaviour).Data(x2, 7)))
                                    x4 = game.Data.StringListObj(slotBehaviour).Data(x2, hunrid)
                                    modificationPTS = CInt(Val(game.Data.StringListObj(slotBehaviour).Data(x2, 8)))
                                    modificationType = CInt(Val(game.Data.StringListObj(slotBehaviour).Data(x2, 9)))

                                    attack = False
                                    ' Attack mode counts in combat type 1; defence mode counts in
                                    ' combat type 3 or for artillery. The row is then kept only
                                    ' for radius 2 or 3, and only if the other unit's group
                                    ' matches the groupFilter.
                                    If cc.CombatType = 1 And attackMode = 1 Then attack = True
                                    If cc.CombatType = 3 And defenseMode = 1 Then attack = True
                                    If defenseMode = 1 And cc.game.Data.SFTypeObj(cc.IList(moNR1).ISFType).ArtRange > 0 Then attack = True

                                    If radius <> 3 And radius <> 2 Then attack = False 'no defense vals for deployed
                                    If groupFilter > -1 And groupFilter <> game.Data.SFTypeObj(cc.IList(moNR2).ISFType).UnitGroup Then attack = False

                                    If attack = True Then
                                        ' modNr 12 applies direct feat effects to defval. Any
                                        ' other modNr only records a skill modification that the
                                        ' leader rolls further down can use.
                                        If modNr = 12 Then
                                            ' Percentage and flat bonuses stack. With defval 200,
                                            ' modifier 10 and modificationPTS 5, defval becomes
                                            ' 220 and then 225.
                                            If id = 11 And moNR1 = defnr Then
                                                s9 = ""
                                                If modifier > 0 Then
                                                    localPTS = CInt(defval * modifier / 100)
                                                    defval += localPTS
                                                    s9 = featName & " provided " & modifier.ToString & "% extra defensive points. "
                                                End If
                                                If modificationPTS > 0 Then
                                                    localPTS = modificationPTS
                                                    defval += localPTS
                                                    s9 += featName & " provided " & modificationPTS.ToString & " extra defensive points."
                                                End If
                                            End If
                                            ' Here the percentage comes from the defender's
                                            ' entrenchment rather than modifier. With defval 200
                                            ' and IEntrench 30, 60 points are added.
                                            If id = &H25 And moNR1 = defnr Then
                                                s9 = ""
                                                If modifier > 0 Then
                                                    origInt = cc.IList(defnr).IEntrench
                                                    localPTS = CInt(CInt(defval * origInt / 100))
                                                    defval += localPTS
                                                    s9 = featName & " provided " & localPTS.ToString & "% extra defensive points. "
                                                End If
                                            End If
                                            If id = &HF Then
                                                If moNR1 = defnr Then
                                                    ' Readiness is only raised, never lowered. With SF
                                                    ' Rdn 80 and modifier 50 the floor is 40, so an
                                                    ' element at 30 goes to 40, and s9 reports 10
                                                    ' points.
                                                    origInt = CInt(game.Data.SFObj(cc.IList(defnr).ISFNr).Rdn * modifier / 100)
                                                    localPTS = origInt - cc.IList(defnr).IRdn
                                                    If cc.IList(defnr).IRdn < origInt Then cc.IList(defnr).IRdn = origInt
                                                    If localPTS > 0 Then s9 = featName & " increased our readiness with " & localPTS.ToString & "points back to " & modifier.ToString & "% of original readiness."
                                                End If
                                            End If
                                        Else
                                            ' Only the defender's own feat sets the skill
                                            ' modification. A positive modifier names one skill
                                            ' from slotSkillTypes, otherwise the message covers
                                            ' all skills.
                                            If id = 12 And moNR1 = defnr Then
                                                If modifier > 0 Then
                                                    x4 = "on skill '" & game.Data.StringListObj(slotSkillTypes).GetData(0, modifier, 1) & "'"
                                                Else
                                                    x4 = "on all skills."
                                                End If
                                                s9 = featName & " gives a skill modification of " & modificationPTS.ToString & " points " & x4
                                                skillType = modifier
                                                speciality = modificationPTS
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

        ' Fires with a probability equal to UhqPow in percent, because Next(0, 100) returns 0 to
        ' 99. For example, UhqPow 60 passes on rolls 0 to 59.
        If bonusChar > 0 And cc.UList(cc.IList(defnr).IUlistNr).UhqPow > DrawMod.RandyNumber.Next(0, 100) Then 'combined arms/shock doctrine
            origVal = defval
            modifier = 0
            Dim sf10 As SFTypeClass = game.Data.SFTypeObj(cc.IList(defnr).ISFType)

            ' Each block below applies only for its own modNr and unit condition. modifier records
            ' which skill was rolled so the bonus log can be keyed by it, and stays 0 when none
            ' applied.
            If sf10.Theater < 2 Then
                If modNr = 8 Then    'armor/AT
                    ' Only a skill roll above 100 adds anything, and the bonus scales with
                    ' SKILLEFFECT. With defval 100 and a roll of 130, the added amount is 30 times
                    ' SKILLEFFECT.
                    localPTS = CachedSkillRoll(game, bonusChar, 24)
                    If 24 = skillType Or skillType = -1 Then localPTS += speciality
                    ' SL.AddWeight is called whether or not the roll beat 100, so the skill use is
                    ' recorded even when it gave no bonus.
                    SL.AddWeight(bonusChar, 1, 24, 0, 0, 0, 0, True, True, False)
                    If localPTS > 100 Then
                        defval += defval * (localPTS - 100) / 100 * SKILLEFFECT
                    End If
                    modifier = 24
                End If

                If modNr = 1 And unitGroup = 3 And sf10.ArtRange < 1 Then
                    localPTS = CachedSkillRoll(game, bonusChar, 31)
                    If 31 = skillType Or skillType = -1 Then localPTS += speciality
                    SL.AddWeight(bonusChar, 1, 31, 0, 0, 0, 0, True, True, False)
                    If localPTS > 100 Then
                        defval += defval * (localPTS - 100) / 100 * SKILLEFFECT
                    End If
                    modifier = 31
                End If

                If modNr = 2 And (unitGroup = 1 Or (unitGroup = 3 And sf10.ArtRange > 0)) Then
                    localPTS = CachedSkillRoll(game, bonusChar, 32)
                    If 32 = skillType Or skillType = -1 Then localPTS += speciality
                    SL.AddWeight(bonusChar, 1, 32, 0, 0, 0, 0, True, True, False)
                    If localPTS > 100 Then
                        defval += defval * (localPTS - 100) / 100 * SKILLEFFECT
                    End If
                    modifier = 32
                End If

                If modNr = 3 And unitGroup = 0 Then
                    localPTS = CachedSkillRoll(game, bonusChar, 33)
                    If 33 = skillType Or skillType = -1 Then localPTS += speciality
                    SL.AddWeight(bonusChar, 1, 33, 0, 0, 0, 0, True, True, False)
                    If localPTS > 100 Then
                        defval += defval * (localPTS - 100) / 100 * SKILLEFFECT
                    End If
                    modifier = 33
                End If

                If modNr = 7 And cc.IList(defnr).IAttacker = 0 Then 'entrenchment
                    localPTS = CachedSkillRoll(game, bonusChar, 37)
                    If 37 = skillType Or skillType = -1 Then localPTS += speciality
                    SL.AddWeight(bonusChar, 1, 37, 0, 0, 0, 0, True, True, False)
                    If localPTS > 100 Then
                        defval += defval * (localPTS - 100) / 100 * SKILLEFFECT
                    End If
                    modifier = 37
                End If

                ' The retreat case differs from the others: the use is recorded only when the roll
                ' exceeds 100, and a success multiplies defval by four instead of scaling with
                ' SKILLEFFECT.
                If modNr = 4 And cc.IList(defnr).IRetreat > 0 Then 'retreat
                    localPTS = CachedSkillRoll(game, bonusChar, 13)
                    If 13 = skillType Or skillType = -1 Then localPTS += speciality
                    If localPTS > 100 Then
                        SL.AddWeight(bonusChar, 1, 13, 0, 0, 0, 0, True, True, False)
                        defval += defval * 3
                    End If
                    modifier = 13
                End If
            End If
            ' Converts the change into a whole percentage for the log; for example, origVal 100
            ' rising to 118 logs 18. The origVal check avoids dividing by zero.
            If origVal > 0 Then localPTS = CInt(((defval - origVal) * 100) / origVal) Else localPTS = 0

            If origVal > 0 And modifier > 0 Then
                ' The log keeps one entry per character and skill. The first bonus creates it with
                ' count 1, and later bonuses add to Weight and increment the Data1 count.
                bonusEntry = logLeaderBonusDef.FindNr(bonusChar, -1, modifier, -1, -1, -1)
                If bonusEntry <= -1 Then
                    logLeaderBonusDef.AddWeight(bonusChar, localPTS, 1, modifier, 0, 0, 0, False, False, False)
                Else
                    logLeaderBonusDef.Weight(bonusEntry) += localPTS
                    logLeaderBonusDef.Data1(bonusEntry) += 1
                End If
            End If
        End If

        ' Commando leaders get no random gate. They roll only for modNr 9 and are logged in the
        ' same leader log as the general.
        If commandoChar > 0 Then
            origVal = defval
            modifier = 0

            If modNr = 9 Then '..., unit feat
                localPTS = CachedSkillRoll(game, commandoChar, 18)
                If 18 = skillType Or skillType = -1 Then localPTS += speciality
                SL.AddWeight(commandoChar, 1, 18, 0, 0, 0, 0, True, True, False)
                If localPTS > 100 Then
                    defval += defval * (localPTS - 100) / 100 * SKILLEFFECT
                End If
                modifier = 18
            End If

            If origVal > 0 Then localPTS = CInt(((defval - origVal) * 100) / origVal) Else localPTS = 0
            If origVal > 0 And modifier > 0 Then
                bonusEntry = logLeaderBonusDef.FindNr(commandoChar, -1, modifier, -1, -1, -1)
                If bonusEntry <= -1 Then
                    logLeaderBonusDef.AddWeight(commandoChar, localPTS, 1, modifier, 0, 0, 0, False, False, False)
                Else
                    logLeaderBonusDef.Weight(bonusEntry) += localPTS
                    logLeaderBonusDef.Data1(bonusEntry) += 1
                End If
            End If
        End If

        ' Requires modNr 14, a Designer value of at least 188, and a positive SFTypeVar(29) on the
        ' defender's type before any coating bonus is computed.
        If modNr = 14 AndAlso CInt(Val(game.Data.Designer)) >= 188 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(29) > 0 Then
            origVal = defval
            ' The attacker's SFTypeVar(37) picks how much of the defender's SFTypeVar(29) counts:
            ' type 3 uses all of it, type 4 half, and any other value gives nothing.
            modificationType = game.Data.SFTypeObj(cc.IList(attnr2).ISFType).SFTypeVar(37)
            modificationHexType = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(38)
            modificationHexTypeValue = 100
            If modificationType = 3 Or modificationType = 4 Then
                mmID = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(42)
                modificationPTS = CInt(Val(game.Data.StringListObj(slotMM).GetData(0, mmID, 1)))
                If modificationPTS > 0 And mmID > 0 Then
                    val1 = 0
                    If modificationType = 3 Then
                        val1 = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(29)
                    End If
                    If modificationType = 4 Then
                        val1 = CInt(game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(29) / 2)
                    End If
                    ' Caps the bonus by the slotMM value. With SFTypeVar(29) 20, type 3 and
                    ' modificationPTS 25, val1 = Min(20, CInt(20 * 25 / 50)) = 10, so defval rises
                    ' by 10 percent.
                    val1 = Math.Min(val1, CInt(val1 * modificationPTS / 50)) 'too easy to get it to +25%
                    If val1 > 0 Then
                        s9 = s9 & val1.ToString & " hitpoints bonus due to Ablat Coating."
                        defval += CInt(defval * val1 / 100)
                        If origVal > 0 Then
                            localPTS = CInt(((defval - origVal) * 100) / origVal)
                            ' otherBonusDef is keyed by the defending element's IAttacker value
                            ' with category 1, so each combat side builds up its own total.
                            bonusEntry = otherBonusDef.FindNr(cc.IList(defnr).IAttacker, -1, 1, -1, -1, -1)
                            If bonusEntry <= -1 Then
                                otherBonusDef.AddWeight(cc.IList(defnr).IAttacker, localPTS, 1, 1, 0, 0, 0, False, False, False)
                            Else
                                otherBonusDef.Weight(bonusEntry) += localPTS
                                otherBonusDef.Data1(bonusEntry) += 1
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If modNr = 10 Then 'parade rest/ relaxed/alert

            origVal = defval
            unr = cc.IList(defnr).IUnr
            ' Without a primary HQ found in the chain walk this whole branch is skipped, including
            ' the log update.
            If primaryHqHisNr > -1 Then
                If cc.AttackerRegime = game.Data.UnitObj(unr).Regime Then
                    unitGroup = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
                    If unitGroup = 0 Or unitGroup = 4 Then
                        H2 = game.Data.HistoricalUnitObj(primaryHqHisNr).GiveHisVarValue(22)
                    ElseIf unitGroup = 1 Or unitGroup = 6 Then
                        H2 = game.Data.HistoricalUnitObj(primaryHqHisNr).GiveHisVarValue(23)
                    ElseIf unitGroup = 2 Or unitGroup = 3 Then
                        H2 = game.Data.HistoricalUnitObj(primaryHqHisNr).GiveHisVarValue(24)
                    End If
                End If

                If cc.DefenderRegime = game.Data.UnitObj(unr).Regime Then
                    unitGroup = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
                    If unitGroup = 0 Or unitGroup = 4 Then
                        H2 = game.Data.HistoricalUnitObj(primaryHqHisNr).GiveHisVarValue(25)
                    ElseIf unitGroup = 1 Or unitGroup = 6 Then
                        H2 = game.Data.HistoricalUnitObj(primaryHqHisNr).GiveHisVarValue(26)
                    ElseIf unitGroup = 2 Or unitGroup = 3 Then
                        H2 = game.Data.HistoricalUnitObj(primaryHqHisNr).GiveHisVarValue(27)
                    End If
                End If

                ' The posture value in HistoricalUnitObj var 40 decides whether the element's
                ' defence is wiped out entirely.
                H2 = game.Data.HistoricalUnitObj(primaryHqHisNr).GiveHisVarValue(40)
                ' Value 4 zeroes defval on a 20 percent roll (below 200 of 0 to 999) in any round.
                If H2 = 4 AndAlso DrawMod.RandyNumber.Next(0, 1000) < 200 Then
                    defval = 0
                End If
                ' Values 3, 5 and 6 apply only when the element began retreating in the previous
                ' round (IRetreat equals CombatRound - 1 and is positive). They zero defval with
                ' chances of 5, 75 and 50 percent.
                If H2 = 3 And cc.IList(defnr).IRetreat = cc.CombatRound - 1 And cc.IList(defnr).IRetreat > 0 Then
                    If DrawMod.RandyNumber.Next(0, 1000) < 50 Then defval = 0
                End If

                If H2 = 5 And cc.IList(defnr).IRetreat = cc.CombatRound - 1 And cc.IList(defnr).IRetreat > 0 Then
                    If DrawMod.RandyNumber.Next(0, 1000) < 750 Then defval = 0
                End If

                If H2 = 6 And cc.IList(defnr).IRetreat = cc.CombatRound - 1 And cc.IList(defnr).IRetreat > 0 Then
                    If DrawMod.RandyNumber.Next(0, 1000) < 500 Then defval = 0
                End If

                ' A zeroed defval logs -100 here. When defval is unchanged a 0 is still added and
                ' the count still goes up.
                If origVal > 0 Then localPTS = CInt(((defval - origVal) * 100) / origVal) Else localPTS = 0
                bonusEntry = otherBonusDef.FindNr(cc.IList(defnr).IAttacker, -1, 1, -1, -1, -1)
                If bonusEntry <= -1 Then
                    otherBonusDef.AddWeight(cc.IList(defnr).IAttacker, localPTS, 1, 1, 0, 0, 0, False, False, False)
                Else
                    otherBonusDef.Weight(bonusEntry) += localPTS
                    otherBonusDef.Data1(bonusEntry) += 1
                End If
            End If
        End If
        Return defval
    End Function

    ''' <summary>
    ''' Hands the lost unit to PersonalCombatRoll with fixed arguments; no other work is done here.
    ''' </summary>
    Sub UnitLost(ByRef cc As CombatClass, ByVal game As GameClass, ByVal unr As Integer)
        PersonalCombatRoll(cc, game, unr, -1, 75, "", True, False)
    End Sub

    ''' <summary>
    ''' Returns the radiation amount applied around the target hex, or 0 when none was applied.
    ''' Before that it may also add recon points and mark a breakthrough as side effects.
    ''' </summary>
    Function IndividualCombatCall_FirstAttackOfRound(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByRef s9 As String) As Integer
        ' In preview mode nothing is changed: recon, breakthrough and radiation are all skipped.
        If cc.previewMode Then Return 0

        Dim i2 As Integer
        Dim i As Integer
        Dim x2 As Integer
        Dim y2 As Integer
        Dim x4 As Integer
        Dim y4 As Integer
        Dim entry As Integer
        Dim suppression As Integer
        Dim supression2 As Integer
        Dim suppressionOld As Integer
        Dim suppressionNew As Integer
        Dim radLibVar As Integer
        Dim radAmount As Integer
        Dim isf As Integer
        Dim id As Integer


        Dim reconRange As Integer = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(27) 'recon value. 
        Dim reconMvMt As Integer

        ' Only an attacking element with a positive recon value and a real target hex adds recon.
        ' The same amount goes to the attacker regime's ReconPts and to MaxRecon of that hex.
        If reconRange > 0 And cc.TargetX > -1 AndAlso cc.IList(attnr).IAttacker = 1 Then
            With game.Data.MapObj(0)
                .HexObj(cc.TargetX, cc.TargetY).ReconPts(cc.AttackerRegime) += reconRange
                .HexObj(cc.TargetX, cc.TargetY).MaxRecon += reconRange
            End With
        End If

        Dim breakthroughTech As Integer = 0
        If cc.IList(attnr).IAttacker = 1 Then
            ' The tech value is looked up for the regime on the element's own side, the attacker
            ' regime or the defender regime.
            breakthroughTech = CInt(Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 405, 1, game.Data.RegimeObj(cc.AttackerRegime).id, 2)))
        Else
            breakthroughTech = CInt(Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 405, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2)))
        End If


        ' With the tech present, each first attack has a 5 percent chance to mark the element's
        ' breakthrough for the current round.
        If breakthroughTech > 0 Then 'waffenSS bonus
            If DrawMod.RandyNumber.Next(0, 100) < 5 Then
                cc.IList(attnr).IBreakTrough = cc.CombatRound
            End If
        End If

        isf = cc.IList(attnr).ISFType
        radAmount = game.Data.SFTypeObj(isf).SFTypeVar(95)
        ' An ammo modifier below 1 scales the radiation down; for example, 1000 with ILisAmmoMod
        ' 0.5 becomes 500.
        If cc.IList(attnr).ILisAmmoMod < 1 Then radAmount = CInt(radAmount * cc.IList(attnr).ILisAmmoMod)
        ' No radiation means an early return with an empty s9 and no hex changes.
        If radAmount < 1 Then Return 0


        radLibVar = game.Data.FindLibVar("rad", "SE_Data")
        ' Visits a 9 by 9 box around the target. Columns wrap around the map edge, while rows
        ' outside the map are skipped.
        For x2 = cc.TargetX - 4 To cc.TargetX + 4
            For y2 = cc.TargetY - 4 To cc.TargetY + 4
                x4 = x2 : y4 = y2
                ' Wrapping example for MapWidth 99: column 101 becomes 1 and column -2 becomes 98.
                If x4 > game.Data.MapObj(0).MapWidth Then x4 -= game.Data.MapObj(0).MapWidth + 1
                If x4 < 0 Then x4 = game.Data.MapObj(0).MapWidth + 1 + x4
                If y4 >= 0 And y4 <= game.Data.MapObj(0).MapHeight Then
                    i = game.HandyFunctionsObj.Distance(cc.TargetX, cc.TargetY, 0, x4, y4, 0, 5)
                    suppression = 0
                    If i < 5 Then
                        ' Each hex step keeps a quarter of the amount. With 1000 RAD the values by
                        ' distance are 1000, 250, 62, 16 and 4, since CInt rounds halves to even.
                        If i = 0 Then suppression = radAmount
                        If i = 1 Then suppression = CInt(radAmount / 4) 'per hex distance -75%
                        If i = 2 Then suppression = CInt(radAmount / 16)
                        If i = 3 Then suppression = CInt(radAmount / 64)
                        If i = 4 Then suppression = CInt(radAmount / 256)
                    End If
                    If suppression > 0 Then
                        suppressionOld = game.Data.MapObj(0).HexObj(x4, y4).GetHexLibVarValue(radLibVar)
                        suppressionNew = suppressionOld + suppression

                        ' supression2 is the part of the addition that fits below 1000 and is
                        ' never halved. Only the rest is halved once for each thousand boundary
                        ' the hex would pass.
                        supression2 = 0
                        If suppressionOld <= 1000 Then
                            supression2 = 1000 - suppressionOld
                            If suppression < supression2 Then supression2 = suppression
                            suppression -= supression2
                        End If

                        ' Worked case: old 800 plus 500 gives 200 that fits below 1000 and 300
                        ' that does not. The first check still sees 1300, so the 300 halves to
                        ' 150, and the hex ends at 800 + 200 + 150 = 1150.
                        If suppressionNew > 1000 Then suppression = CInt(suppression / 2)
                        suppressionNew = suppressionOld + suppression
                        If suppressionNew > 2000 Then suppression = CInt(suppression / 2)
                        suppressionNew = suppressionOld + suppression
                        If suppressionNew > 3000 Then suppression = CInt(suppression / 2)
                        suppressionNew = suppressionOld + suppression
                        If suppressionNew > 4000 Then suppression = CInt(suppression / 2)
                        suppressionNew = suppressionOld + suppression
                        If suppressionNew > 5000 Then suppression = CInt(suppression / 2)
                        suppressionNew = suppressionOld + suppression
                        If suppressionNew > 6000 Then suppression = CInt(suppression / 2)
                        suppressionNew = suppressionOld + suppression
                        If suppressionNew > 7000 Then suppression = CInt(suppression / 2)
                        suppressionNew = suppressionOld + suppression
                        If suppressionNew > 8000 Then suppression = CInt(suppression / 2)
                        suppressionNew = suppressionOld + suppression
                        If suppressionNew > 9000 Then suppression = CInt(suppression / 2)

                        suppression += supression2
                        suppressionOld += suppression
                        game.Data.MapObj(0).HexObj(x4, y4).SetHexLibVarValue(radLibVar, suppressionOld)
                    End If
                End If
            Next
        Next

        s9 = "Hex irradiated with " & radAmount.ToString & " RAD."
        ' rememberRadPts keeps the largest amount seen so far rather than a sum.
        If radAmount > rememberRadPts Then rememberRadPts = radAmount
        Return radAmount

    End Function

    ''' <summary>
    ''' Returns 3 for combat type 13 and -1 for every other combat type.
    ''' </summary>
    Function AlterCombatLastRound(ByRef cc As CombatClass) As Integer
        If cc.CombatType = 13 Then
            Return 3
        Else
            Return -1
        End If
    End Function


End Class
